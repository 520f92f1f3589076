' Reads and writes label, finished-good detail and unit-master rows in SQL Server for the core
' service, with each SQL statement taken from the project resources. The insert and update methods
' take a SqlCommand from the caller, clear its parameters and overwrite its text, so one command,
' with whatever connection or transaction it carries, can be reused across calls in sequence, such
' as a label insert followed by one detail insert per finished-good line. The read methods take an
' open SqlConnection and create and dispose their own commands and readers. Every method reports
' through a Boolean result plus a ByRef error message set from a caught exception, and logs its
' start, result or error through AppLogger.
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.ServiceModel
Imports VelvalinCore = RenleTro.Velvalin.Core
Imports RenleTro.Data.SqlConnectionManager
Imports RenleTro.Logger
Imports Westwind.Utilities


Partial Public Class WoodTRACKCoreService

    Implements VelvalinCore.ICoreService

#Region "Create New Records"

#Region "New/Existing Label Entry"

#Region "Inserts"

#Region "Insert New Velvalin Label"

    ''' <summary>
    ''' Writes one label row from eLabel. Returns True only when ExecuteNonQuery reports at least
    ''' one affected row; if the SQL runs with row counts turned off it returns -1 and the method
    ''' returns False even though the insert ran. errorMsg is assigned only in the Catch, so a False
    ''' with zero rows leaves whatever text the caller passed in.
    ''' </summary>
    Friend Shared Function InsertNewVelvalinLabel(cmd As SqlCommand, eLabel As VelvalinCore.VelvalinLabel, ByRef errorMsg As String) As Boolean

        Dim success As Boolean = False

        Try

            AppLogger.LogMsg(LogLevel.Debug, My.Resources.WoodTrack_InsertNewVelvalinLabel, New Object() {})

            ' Clearing first matters because the caller's command may still hold parameters from
            ' an earlier call on the same command; without it they would be sent again alongside
            ' the new ones.
            cmd.Parameters.Clear()
            cmd.CommandText = My.Resources.Sql_WoodTrack_InsertIntoVelvalinLabel

            ' The sizes given here, 100 for ItemCode and 50 for the other text fields, are
            ' repeated in GetVelvalinLabelById and the unit-master methods, so a column widened in
            ' the database needs the matching change in each place.
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.LABELNUM, eLabel.LabelNum, 50, False))

#Region "Optional Fields"

            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.ITEMCODE, eLabel.ItemCode, 100, True))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.PRODUCTSIZE, eLabel.ProductSize, 50, True))

            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.LF, eLabel.LF, 50, True))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.BF, eLabel.BF, 50, True))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.PC, eLabel.PC, 50, True))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.LENGTHS, eLabel.Lengths, 50, True))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.WIDTH, eLabel.Width, 50, True))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.SPECIES, eLabel.Species, 50, True))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.GRADE, eLabel.Grade, 50, True))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.THICKNESS, eLabel.Thickness, 50, True))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.TYPE, eLabel.Type, 50, True))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.VENDOR, eLabel.Vendor, 50, True))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.WORKCENTER, eLabel.WorkCenter, 50, True))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.COUNTEDBY, eLabel.CountedBy, 50, True))

            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.PLY, eLabel.Ply, 50, True))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.CAP, eLabel.Cap, 50, True))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.FILL, eLabel.Fill, 50, True))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.NUMOFFILL, eLabel.NumOfFill, 50, True))

            ' DateField is bound the same way as the text fields; GetVelvalinLabelById turns a
            ' NULL in this column back into DateTime.MinValue.
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.DATE, eLabel.DateField, 50, True))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.DIRECTION, eLabel.Direction, 50, True))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.MACHINECENTER, eLabel.MachineCenter, 50, True))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.MACHINEID, eLabel.MachineID, 50, True))

            'ADDED ON 7/31/2018 FOR INVENTORY PROJECT
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.UnitMaterialCost, Convert.ToDouble(eLabel.UMCost)))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.TotalMaterialCost, Convert.ToDouble(eLabel.TotalMaterialCostBF)))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.TotalMaterialCostLF, Convert.ToDouble(eLabel.TotalMaterialCostLF)))

#End Region

            If cmd.ExecuteNonQuery > 0 Then
                success = True
            End If

            AppLogger.LogMsg(LogLevel.Debug, My.Resources.WoodTrack_InsertNewVelvalinLabelReturn, New Object() {success.ToString()})

        Catch exception As Exception
            ' Only the message text reaches the caller; the exception is not rethrown, so the
            ' caller must check the return value to know the insert failed.
            errorMsg = exception.Message
            AppLogger.LogMsg(LogLevel.Error, My.Resources.WoodTrack_InsertNewVelvalinLabelError, New Object() {exception.Message})
        End Try
        Return success

    End Function

#End Region

#Region "Insert New Finished Good Details"

    ''' <summary>
    ''' Adds one finished-good line per call; the label row itself is written by
    ''' InsertNewVelvalinLabel. Success and errorMsg follow the same rules as that method.
    ''' </summary>
    Friend Shared Function InsertNewFinishedGoodDetails(cmd As SqlCommand, fgDetail As VelvalinCore.VelvalinFGDetails, ByRef errorMsg As String) As Boolean

        Dim success As Boolean = False

        Try

            AppLogger.LogMsg(LogLevel.Debug, My.Resources.WoodTrack_InsertNewFinishedGoodDetails, New Object() {})

            ' Same reset as in InsertNewVelvalinLabel, which lets a caller loop over a label's
            ' detail list with one command.
            cmd.Parameters.Clear()
            cmd.CommandText = My.Resources.Sql_WoodTrack_InsertIntoFinishedGoodDetails

            ' The detail row is keyed by the label number under the label's LABELNUM name, the
            ' same key GetVelvalinLabelById uses to read the details back.
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.LABELNUM, fgDetail.LabelNum, 50, False))

#Region "Optional Fields"

            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinFGDetailsConstants.Length, fgDetail.Length, 50, True))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinFGDetailsConstants.Pieces, fgDetail.Pieces, 50, True))
            ' LF reuses the label's LF constant, so its parameter name matches the one in the
            ' label insert.
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.LF, fgDetail.LF, 50, True))

#End Region

            If cmd.ExecuteNonQuery > 0 Then
                success = True
            End If

            AppLogger.LogMsg(LogLevel.Debug, My.Resources.WoodTrack_InsertNewFinishedGoodDetailsReturn, New Object() {success.ToString()})

        Catch exception As Exception
            errorMsg = exception.Message
            AppLogger.LogMsg(LogLevel.Error, My.Resources.WoodTrack_InsertNewFinishedGoodDetailsError, New Object() {exception.Message})
        End Try
        Return success

    End Function

#End Region

#End Region

#End Region

#End Region

#Region "Query Records"

#Region "New/Existing Label Entry"

#Region "Gets"

#Region "Get VelvalinLabel By Id"

    ''' <summary>
    ''' Loads one label by its number, then all its finished-good detail rows, in two queries on the
    ''' same connection. Returns True only when the label row exists; a missing label leaves eLabel
    ''' as Nothing with errorMsg untouched, while a label without details comes back with an empty
    ''' FGDetails list.
    ''' </summary>
    Private Shared Function GetVelvalinLabelById(con As SqlConnection, labelNum As String, ByRef errorMsg As String, ByRef eLabel As VelvalinCore.VelvalinLabel) As Boolean

        Dim success As Boolean = False

        ' Cleared up front so that, when no row matches, the caller never sees an object left from
        ' an earlier call.
        eLabel = Nothing

        Try

            Using cmd As New SqlCommand(My.Resources.Sql_WoodTrack_SelectVelvalinLabelById, con)

                cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.LABELNUM, labelNum, 50, False))

                Using reader As SqlDataReader = cmd.ExecuteReader
                    ' Only the first row is read; any further rows for the same number are
                    ' ignored.
                    If reader.Read Then

                        ' Text columns use .ToString, which turns a database NULL into an empty
                        ' string; DATE cannot be handled that way, so IsDBNull maps NULL to
                        ' DateTime.MinValue, meaning an unset date reads back as 1/1/0001.
                        eLabel = New VelvalinCore.VelvalinLabel() With {
                            .LabelNum = reader(NameOf(VelvalinCore.VelvalinLabelConstants.LABELNUM)).ToString,
                            .ItemCode = reader(NameOf(VelvalinCore.VelvalinLabelConstants.ITEMCODE)).ToString,
                            .ProductSize = reader(NameOf(VelvalinCore.VelvalinLabelConstants.PRODUCTSIZE)).ToString,
                            .LF = reader(NameOf(VelvalinCore.VelvalinLabelConstants.LF)).ToString,
                            .BF = reader(NameOf(VelvalinCore.VelvalinLabelConstants.BF)).ToString,
                            .PC = reader(NameOf(VelvalinCore.VelvalinLabelConstants.PC)).ToString,
                            .Lengths = reader(NameOf(VelvalinCore.VelvalinLabelConstants.LENGTHS)).ToString,
                            .Width = reader(NameOf(VelvalinCore.VelvalinLabelConstants.WIDTH)).ToString,
                            .Species = reader(NameOf(VelvalinCore.VelvalinLabelConstants.SPECIES)).ToString,
                            .Grade = reader(NameOf(VelvalinCore.VelvalinLabelConstants.GRADE)).ToString,
                            .Thickness = reader(NameOf(VelvalinCore.VelvalinLabelConstants.THICKNESS)).ToString,
                            .Type = reader(NameOf(VelvalinCore.VelvalinLabelConstants.TYPE)).ToString,
                            .Vendor = reader(NameOf(VelvalinCore.VelvalinLabelConstants.VENDOR)).ToString,
                            .WorkCenter = reader(NameOf(VelvalinCore.VelvalinLabelConstants.WORKCENTER)).ToString,
                            .CountedBy = reader(NameOf(VelvalinCore.VelvalinLabelConstants.COUNTEDBY)).ToString,
                            .Ply = reader(NameOf(VelvalinCore.VelvalinLabelConstants.PLY)).ToString,
                            .Cap = reader(NameOf(VelvalinCore.VelvalinLabelConstants.CAP)).ToString,
                            .Fill = reader(NameOf(VelvalinCore.VelvalinLabelConstants.FILL)).ToString,
                            .NumOfFill = reader(NameOf(VelvalinCore.VelvalinLabelConstants.NUMOFFILL)).ToString,
                            .DateField = If(IsDBNull(reader(NameOf(VelvalinCore.VelvalinLabelConstants.DATE))), DateTime.MinValue, Convert.ToDateTime(reader(NameOf(VelvalinCore.VelvalinLabelConstants.DATE)))),
                            .Direction = reader(NameOf(VelvalinCore.VelvalinLabelConstants.DIRECTION)).ToString,
                            .MachineCenter = reader(NameOf(VelvalinCore.VelvalinLabelConstants.MACHINECENTER)).ToString,
                            .MachineID = reader(NameOf(VelvalinCore.VelvalinLabelConstants.MACHINEID)).ToString
                        }

                        success = True

                    End If

                End Using

            End Using

            ' The details query runs only after the first reader's Using block has closed it; a
            ' SqlConnection normally allows one open reader at a time, so nesting the second
            ' ExecuteReader inside the first would throw.
            If success Then
                ' We have populated the VelvalinLabel; now populate its FG Details
                eLabel.FGDetails = New List(Of VelvalinCore.VelvalinFGDetails)
                Using cmd As New SqlCommand(My.Resources.Sql_WoodTrack_SelectVelvalinFGDetailsById, con)

                    cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.LABELNUM, labelNum, 50, False))

                    Dim fgDetail As VelvalinCore.VelvalinFGDetails

                    Using reader As SqlDataReader = cmd.ExecuteReader
                        Do While reader.Read

                            ' Each detail row becomes one entry, in the order the query returns
                            ' them.
                            fgDetail = New VelvalinCore.VelvalinFGDetails() With {
                                .LabelNum = GetStringValue(reader(NameOf(VelvalinCore.VelvalinLabelConstants.LABELNUM)), "", False),
                                .Length = GetStringValue(reader(NameOf(VelvalinCore.VelvalinFGDetailsConstants.Length)), "", False),
                                .Pieces = GetStringValue(reader(NameOf(VelvalinCore.VelvalinFGDetailsConstants.Pieces)), "", False),
                                .LF = GetStringValue(reader(NameOf(VelvalinCore.VelvalinLabelConstants.LF)), "", False)
                            }

                            eLabel.FGDetails.Add(fgDetail)
                        Loop

                    End Using

                End Using
            End If
        Catch exception As Exception
            ' An exception in either query is a failure, so the caller never gets a label with
            ' only the details read so far.
            success = False
            errorMsg = exception.Message
            AppLogger.LogMsg(LogLevel.Error, "GetVelvalinLabelById: {0}", exception.Message)
        End Try

        Return success

    End Function

#End Region

#Region "Get Highest Label Num"

    ''' <summary>
    ''' Looks up one label number for the given direction and returns it through labelNum. Returns
    ''' True only when the query yields a row. With no row it returns False and sets errorMsg to a
    ''' fixed not-found text; on an exception it returns False with the exception message, so the
    ''' two False cases differ only by errorMsg.
    ''' </summary>
    Friend Shared Function GetHighestLabelNum(ByVal con As SqlConnection, ByVal direction As String, ByRef errorMsg As String, ByRef labelNum As String) As Boolean

        Dim found As Boolean = False
        labelNum = String.Empty

        Try

            Using cmd As SqlCommand = con.CreateCommand

                cmd.CommandText = My.Resources.GetHighestLabelNum
                ' AddWithValue infers the parameter type from the String value, unlike the sized
                ' parameters built with AsSqlParameter elsewhere in this class.
                cmd.Parameters.AddWithValue(VelvalinCore.VelvalinLabelConstants.DIRECTION, direction)

                Using reader = cmd.ExecuteReader

                    ' labelNum stays String.Empty unless a row is read.
                    If reader.Read Then
                        ' Only the first row is taken, so which label counts as highest depends on
                        ' the ordering in the query text.
                        labelNum = GetStringValue(reader(NameOf(VelvalinCore.VelvalinLabelConstants.LABELNUM)), "", False)
                        found = True
                    Else
                        'no label found; is expected; we don't really care
                        errorMsg = "FL LOCATION NOT FOUND"
                    End If
                End Using
            End Using

        Catch ex As Exception
            ' Logged as Degraded rather than Error, the same level GetFGItemCodeList uses.
            AppLogger.LogMsg(LogLevel.Degraded, My.Resources.GetHighestLabelNumError, New Object() {ex.Message})
            errorMsg = ex.Message
        End Try

        Return found

    End Function

#End Region

#End Region

#End Region

#Region "Inventory Management"
#Region "Process Finished Good"

#Region "Get FG Item Code List"

    ''' <summary>
    ''' Collects every item code the list query returns, one FGItemCode per row. success turns True
    ''' on the first row read, so an empty result returns False with an empty list and errorMsg left
    ''' unchanged.
    ''' </summary>
    Friend Shared Function GetFGItemCodeList(con As SqlConnection, ByRef errorMsg As String, ByRef itemCodeList As List(Of VelvalinCore.FGItemCode)) As Boolean
        Dim success As Boolean = False

        ' The list is replaced before the query, so the caller always gets a list object back
        ' rather than Nothing.
        itemCodeList = New List(Of VelvalinCore.FGItemCode)

        Try
            Using cmd = con.CreateCommand
                cmd.CommandText = My.Resources.GetICList

                Using reader = cmd.ExecuteReader
                    Do While reader.Read
                        Dim fgItemCode As New VelvalinCore.FGItemCode()
                        fgItemCode.ItemCode = GetStringValue(reader(NameOf(VelvalinCore.VelvalinLabelConstants.ITEMCODE)), "", True)
                        itemCodeList.Add(fgItemCode)
                        success = True
                    Loop
                End Using

            End Using

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Degraded, My.Resources.GetFGItemCodeListError, New Object() {ex.Message})
            errorMsg = ex.Message
        End Try

        Return success
    End Function

#End Region

#End Region

#Region "Process Unit Master"

#Region "Inserts"

#Region "Insert New Unit Master"

    ''' <summary>
    ''' Writes one unit-master row from unitRecord, holding the production run, inbound and outbound
    ''' unit, costs, unused amount, item, vendor, PO number and timestamp. The return value and
    ''' errorMsg follow the same rules as InsertNewVelvalinLabel: True only on at least one affected
    ''' row, message set only on an exception.
    ''' </summary>
    Friend Shared Function InsertNewUnitMaster(cmd As SqlCommand, unitRecord As VelvalinCore.UnitMaster, ByRef errorMsg As String) As Boolean

        Dim success As Boolean = False

        Try

            AppLogger.LogMsg(LogLevel.Debug, My.Resources.InsertNewUnitMaster, New Object() {})

            ' Reset so this can share a command with the label and detail inserts or with
            ' UpdateUnitMaster.
            cmd.Parameters.Clear()
            cmd.CommandText = My.Resources.Sql_WoodTrack_InsertIntoUnitMaster

            ' Parameter names come from three places, UserScanDetail, UnitMaster and the label
            ' constants, and must match the names in the resource SQL, or SQL Server rejects the
            ' statement with an undeclared variable.
            cmd.Parameters.Add(AsSqlParameter(UserScanDetail.ProductionRunNum, unitRecord.ProdRun, 50, True))
            cmd.Parameters.Add(AsSqlParameter(UnitMaster.Inbound_Unit, unitRecord.InboundUnit, 50, False))
            cmd.Parameters.Add(AsSqlParameter(UnitMaster.Outbound_Unit, unitRecord.OutboundUnit, 50, False))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.UnitMaterialCost, Convert.ToDouble(unitRecord.UMCost)))
            cmd.Parameters.Add(AsSqlParameter(UnitMaster.Total_Material_Cost, Convert.ToDouble(unitRecord.TotalMaterialCost)))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.COUNTEDBY, unitRecord.CountedBy, 50, True))
            cmd.Parameters.Add(AsSqlParameter(UnitMaster.Unused_Material_Amount, unitRecord.UnusedMaterialAmt))
            cmd.Parameters.Add(AsSqlParameter(UnitMaster.Material_Unit_of_Measure, unitRecord.MaterialUM, 50, True))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.ITEMCODE, unitRecord.ItemCode, 100, True))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.LENGTHS, unitRecord.Lengths))
            cmd.Parameters.Add(AsSqlParameter(UnitMaster.Output_Process, unitRecord.OutputProcess, 50, True))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.VENDOR, unitRecord.Vendor, 50, True))
            cmd.Parameters.Add(AsSqlParameter(UnitMaster.PO_Nbr, unitRecord.PO_Nbr, 50, True))
            cmd.Parameters.Add(AsSqlParameter(UnitMaster.TimeStamp, unitRecord.TimeStamp, True))

            If cmd.ExecuteNonQuery > 0 Then
                success = True
            End If

            AppLogger.LogMsg(LogLevel.Debug, My.Resources.InsertNewUnitMasterReturn, New Object() {success.ToString()})

        Catch exception As Exception
            errorMsg = exception.Message
            AppLogger.LogMsg(LogLevel.Error, My.Resources.InsertNewUnitMasterError, New Object() {exception.Message})
        End Try
        Return success

    End Function

#End Region
#End Region

#Region "Updates"

#Region "Update Unit Master"

    ''' <summary>
    ''' Binds the same parameters as InsertNewUnitMaster, in the same order, against the update
    ''' statement, so a field added to one method usually needs the same line in the other. It
    ''' returns True only when the statement affects at least one row; zero affected rows gives
    ''' False with errorMsg untouched.
    ''' </summary>
    Friend Shared Function UpdateUnitMaster(cmd As SqlCommand, unitRecord As VelvalinCore.UnitMaster, ByRef errorMsg As String) As Boolean

        Dim success As Boolean = False

        Try

            AppLogger.LogMsg(LogLevel.Debug, My.Resources.UpdateUnitMaster, New Object() {})

            ' Same parameter reset as in the insert methods, so this can follow
            ' InsertNewUnitMaster on the same command.
            cmd.Parameters.Clear()
            cmd.CommandText = My.Resources.Sql_WoodTrack_UpdateUnitMaster

            cmd.Parameters.Add(AsSqlParameter(UserScanDetail.ProductionRunNum, unitRecord.ProdRun, 50, True))
            cmd.Parameters.Add(AsSqlParameter(UnitMaster.Inbound_Unit, unitRecord.InboundUnit, 50, False))
            cmd.Parameters.Add(AsSqlParameter(UnitMaster.Outbound_Unit, unitRecord.OutboundUnit, 50, False))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.UnitMaterialCost, Convert.ToDouble(unitRecord.UMCost)))
            cmd.Parameters.Add(AsSqlParameter(UnitMaster.Total_Material_Cost, Convert.ToDouble(unitRecord.TotalMaterialCost)))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.COUNTEDBY, unitRecord.CountedBy, 50, True))
            cmd.Parameters.Add(AsSqlParameter(UnitMaster.Unused_Material_Amount, unitRecord.UnusedMaterialAmt))
            cmd.Parameters.Add(AsSqlParameter(UnitMaster.Material_Unit_of_Measure, unitRecord.MaterialUM, 50, True))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.ITEMCODE, unitRecord.ItemCode, 100, True))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.LENGTHS, unitRecord.Lengths))
            cmd.Parameters.Add(AsSqlParameter(UnitMaster.Output_Process, unitRecord.OutputProcess, 50, True))
            cmd.Parameters.Add(AsSqlParameter(VelvalinCore.VelvalinLabelConstants.VENDOR, unitRecord.Vendor, 50, True))
            cmd.Parameters.Add(AsSqlParameter(UnitMaster.PO_Nbr, unitRecord.PO_Nbr, 50, True))
            cmd.Parameters.Add(AsSqlParameter(UnitMaster.TimeStamp, unitRecord.TimeStamp, True))

            If cmd.ExecuteNonQuery > 0 Then
                success = True
            End If

            AppLogger.LogMsg(LogLevel.Debug, My.Resources.UpdateUnitMasterReturn, New Object() {success.ToString()})

        Catch exception As Exception
            ' As in the other write methods, a failure reaches the caller only as errorMsg plus
            ' the False result; nothing is rethrown.
            errorMsg = exception.Message
            AppLogger.LogMsg(LogLevel.Error, My.Resources.UpdateUnitMasterError, New Object() {exception.Message})
        End Try
        Return success

    End Function

#End Region

#End Region

#End Region

#End Region
#End Region

End Class
