' Reads and writes production-run and machine-center rows in SQL Server through ADO.NET, as shared
' helpers on the service class. UpdateProductionRunMaster and CreateTableScheduleUpdate take a
' caller's SqlCommand: each clears its parameters, replaces its text and opens its connection only
' if it is closed, so one command can be reused across several calls. The three readers take a
' SqlConnection and build their own command but never open it, so the caller must pass an open
' connection. The four methods with a strMessage argument report through a Boolean result plus
' that message; CreateTableScheduleUpdate reports through the log instead.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Runtime.Remoting.Messaging
Imports System.ServiceModel
Imports RenleTro.Data
Imports RenleTro.Evermark
Imports RenleTro.Velvalin.Core
Imports RenleTro.Logger
Imports RenleTro.Status
Imports RenleTro.Utility
Imports GalriTec.Velvalin.DBAccess
Imports GalriTec.Velvalin.Utility

Partial Public Class WoodTRACKCoreService
    Implements ICoreService


    ''' <summary>
    ''' Rewrites every column of one ProductionRunMaster row from the object passed in. Returns True
    ''' when at least one row was updated. Returns False with strMessage unchanged when no row
    ''' matched, and False with the exception text in strMessage when the command failed.
    ''' </summary>
    Friend Shared Function UpdateProductionRunMaster(ByVal cmd As SqlCommand, ProdRunMaster As ProductionRunMaster, ByRef strMessage As String) As Boolean

        Try

            ' The command may still hold parameters from an earlier call on the same command;
            ' without clearing it, adding "@machineid" again would fail or send duplicate
            ' parameters.
            cmd.Parameters.Clear()

            ' ProdRun, MachineCenter and MachineId appear in both SET and WHERE with the same
            ' parameter, so they only locate the row and never change. Moving a run to another
            ' machine needs a different statement.
            cmd.CommandText = "Update ProductionRunMaster " & _
                                "SET MachineId = @machineid, MachineCenter = @machinecenter, ProdRun = @prodrun, StationName = @stationname, InboundUnits = @inboundunits, OutboundUnits = @outboundunits, " & _
                                "UserName = @username, OpenDate = @opendate, CloseDate = @closedate, Status = @status, InputMaterial = @inputmaterial, OutputMaterial = @outputmaterial, " & _
                                "SavedInboundUnits = @savedinboundunits, SavedOutboundUnits = @savedoutboundunits, MaterialUM = @materialum, ProductSize = @productsize, TimeStamp = @timestamp " & _
                                "WHERE ProdRun = @prodrun AND MachineCenter = @machinecenter AND MachineID = @machineid "

            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@machineid", ProdRunMaster.MachineID, 100, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@machinecenter", ProdRunMaster.MachineCenter, 100, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@prodrun", ProdRunMaster.ProdRun, 50, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@stationname", ProdRunMaster.StationName, 50, True))
            ' The unit columns and their saved copies are read back as strings by
            ' GetProdRunMaster, and here they are given a size of 3999, larger than the other text
            ' fields.
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@inboundunits", ProdRunMaster.InboundUnits, 3999, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@outboundunits", ProdRunMaster.OutboundUnits, 3999, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@username", ProdRunMaster.User, 50, True))
            ' A run that is still open has no CloseDate; a missing date is sent as NULL.
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@opendate", ProdRunMaster.OpenDate.GetValueOrDefault(), True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@closedate", ProdRunMaster.CloseDate.GetValueOrDefault(), True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@status", ProdRunMaster.Status, 50, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@inputmaterial", ProdRunMaster.InputMaterial, 100, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@outputmaterial", ProdRunMaster.OutputMaterial, 100, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@savedinboundunits", ProdRunMaster.SavedInboundUnits, 3999, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@savedoutboundunits", ProdRunMaster.SavedOutboundUnits, 3999, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@materialum", ProdRunMaster.MaterialUM, 50, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@productsize", ProdRunMaster.ProductSize, 100, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@timestamp", ProdRunMaster.TimeStamp, True))

            ' Only a closed connection is opened here. An already open one, for example one the
            ' caller is using for a transaction, is left as it is and is not closed on exit.
            If cmd.Connection.State <> ConnectionState.Open Then
                cmd.Connection.Open()
            End If

            ' ExecuteNonQuery gives the number of rows matched. Example: one row with ProdRun
            ' "R1", center "C1" and machine "M1" gives 1, so the result is True. If that row is
            ' missing, the count is 0 and the result is False.
            Return cmd.ExecuteNonQuery > 0

        Catch ex As System.Exception
            ' The function name is used as the return value. strMessage is written only on this
            ' path.
            UpdateProductionRunMaster = False
            strMessage = ex.Message
        End Try


    End Function

    ''' <summary>
    ''' Loads the ProductionRunMaster row for a machine center and machine ID into prodRunMaster. It
    ''' returns True only when a row was read. On no row or an error, the result is False and
    ''' prodRunMaster is Nothing.
    ''' </summary>
    Friend Shared Function GetProdRunMaster(ByVal conn As SqlConnection, ByVal machineCenter As String, ByVal machineId As String, ByRef strMessage As String, ByRef prodRunMaster As ProductionRunMaster) As Boolean

        ' Both outputs are reset first, so a caller that only checks prodRunMaster still sees
        ' Nothing after a failure or an empty result.
        GetProdRunMaster = False
        prodRunMaster = Nothing

        Try
            Using cmd As SqlCommand = conn.CreateCommand
                ' The filter has no ProdRun and no ORDER BY. When several runs share the same
                ' center and machine, the one returned is whichever row the server yields first.
                cmd.CommandText = "SELECT pm.* FROM ProductionRunMaster AS pm " + _
                                "WHERE pm.MachineCenter = @machinecenter AND pm.MachineId = @machineid "

                cmd.Parameters.AddWithValue("@machinecenter", machineCenter)
                cmd.Parameters.AddWithValue("@machineid", machineId)

                Using dreader As SqlDataReader = cmd.ExecuteReader

                    ' Only the first row is read, and any further matching rows are ignored. When
                    ' no row matches, strMessage is left untouched, so an empty message together
                    ' with False means "not found".
                    If dreader.Read Then

                        Dim pmast As New ProductionRunMaster

                        pmast.ProdRun = SqlConnectionManager.GetStringValue(dreader("ProdRun"), "", True)
                        pmast.MachineID = SqlConnectionManager.GetStringValue(dreader("MachineId"), "", True)
                        pmast.MachineCenter = SqlConnectionManager.GetStringValue(dreader("MachineCenter"), "", True)
                        pmast.StationName = SqlConnectionManager.GetStringValue(dreader("StationName"), "", True)
                        ' The unit counts are mapped as strings with an empty-string fallback.
                        ' They are not parsed into numbers here.
                        pmast.InboundUnits = SqlConnectionManager.GetStringValue(dreader("InboundUnits"), "", True)
                        pmast.OutboundUnits = SqlConnectionManager.GetStringValue(dreader("OutboundUnits"), "", True)
                        pmast.User = SqlConnectionManager.GetStringValue(dreader("UserName"), "", True)
                        ' Both run dates use DateTime.MinValue as the fallback passed to
                        ' GetDateValue. Callers compare against MinValue rather than checking
                        ' HasValue to find a missing date.
                        pmast.OpenDate = SqlConnectionManager.GetDateValue(dreader("OpenDate"), DateTime.MinValue)
                        pmast.CloseDate = SqlConnectionManager.GetDateValue(dreader("CloseDate"), DateTime.MinValue)
                        pmast.Status = SqlConnectionManager.GetStringValue(dreader("Status"), "", True)
                        pmast.InputMaterial = SqlConnectionManager.GetStringValue(dreader("InputMaterial"), "", True)
                        pmast.OutputMaterial = SqlConnectionManager.GetStringValue(dreader("OutputMaterial"), "", True)
                        pmast.SavedInboundUnits = SqlConnectionManager.GetStringValue(dreader("SavedInboundUnits"), "", True)
                        pmast.SavedOutboundUnits = SqlConnectionManager.GetStringValue(dreader("SavedOutboundUnits"), "", True)
                        pmast.MaterialUM = SqlConnectionManager.GetStringValue(dreader("MaterialUM"), "", True)
                        pmast.ProductSize = SqlConnectionManager.GetStringValue(dreader("ProductSize"), "", True)
                        ' TimeStamp uses a different fallback (1 January 1900) from the run dates,
                        ' so code that tests for an unset value must use the matching sentinel.
                        pmast.TimeStamp = SqlConnectionManager.GetDateValue(dreader("TimeStamp"), #1/1/1900#)

                        prodRunMaster = pmast
                        GetProdRunMaster = True
                    End If
                End Using
            End Using
        Catch ex As System.Exception
            ' ExecuteReader throws if conn is not open. That failure ends up here as False with
            ' the exception text in strMessage.
            strMessage = ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Returns the MachineCenterFieldRequirements rows for one machine center as MachineCenter
    ''' objects. Each Boolean flag column falls back to False and each text column to an empty
    ''' string.
    ''' </summary>
    Friend Shared Function GetMachineCenterInfoListByMachineCenter(ByVal conn As SqlConnection, ByVal machineCenter As String, ByRef strMessage As String, ByRef machCenterList As List(Of MachineCenter)) As Boolean

        Dim bRtn As Boolean = False

        ' The list is created before the query runs, so the caller always receives a list, even
        ' after an exception, and never Nothing.
        machCenterList = New List(Of MachineCenter)

        Try
            Using cmd As SqlCommand = conn.CreateCommand
                ' Every row already shares the filtered center name, so the ORDER BY does not
                ' decide the order among them.
                cmd.CommandText = "SELECT mr.* FROM MachineCenterFieldRequirements AS mr " + _
                                "WHERE mr.MachineCenter = @machinecenter " +
                                "ORDER BY MachineCenter ASC"

                cmd.Parameters.AddWithValue("@machinecenter", machineCenter)

                Using dreader As SqlDataReader = cmd.ExecuteReader

                    ' Each row becomes a new MachineCenter object. Example: two rows for center
                    ' "C1" give a list of two entries and a True result.
                    While dreader.Read

                        Dim materialMachCenter As New MachineCenter

                        materialMachCenter.RecordId = SqlConnectionManager.GetIntegerValue(dreader("RecordID"), 0)
                        materialMachCenter.MachineCenter = SqlConnectionManager.GetStringValue(dreader("MachineCenter"), "", True)
                        materialMachCenter.MachineIDRequired = SqlConnectionManager.GetBooleanValue(dreader("MachineIdRequired"), False)
                        materialMachCenter.RunNumberRequired = SqlConnectionManager.GetBooleanValue(dreader("RunNumberRequired"), False)
                        materialMachCenter.StartTimeRequired = SqlConnectionManager.GetBooleanValue(dreader("StartTimeRequired"), False)
                        materialMachCenter.EndTimeRequired = SqlConnectionManager.GetBooleanValue(dreader("EndTimeRequired"), False)
                        materialMachCenter.ThicknessRequired = SqlConnectionManager.GetBooleanValue(dreader("ThicknessRequired"), False)
                        materialMachCenter.SpeciesRequired = SqlConnectionManager.GetBooleanValue(dreader("SpeciesRequired"), False)
                        materialMachCenter.GradeRequired = SqlConnectionManager.GetBooleanValue(dreader("GradeRequired"), False)
                        materialMachCenter.InputQuantityUnit = SqlConnectionManager.GetStringValue(dreader("InputQuantityUnit"), "", True)
                        materialMachCenter.OutputQuantityUnit = SqlConnectionManager.GetStringValue(dreader("OutputQuantityUnit"), "", True)
                        materialMachCenter.GlueUpRatioRequired = SqlConnectionManager.GetBooleanValue(dreader("GlueUpRatioRequired"), False)
                        materialMachCenter.OutputProductRequired = SqlConnectionManager.GetBooleanValue(dreader("OutputProductRequired"), False)
                        materialMachCenter.YieldRequired = SqlConnectionManager.GetBooleanValue(dreader("YieldRequired"), False)
                        materialMachCenter.Comment = SqlConnectionManager.GetStringValue(dreader("Comment"), "", True)
                        materialMachCenter.WidthRequired = SqlConnectionManager.GetBooleanValue(dreader("WidthRequired"), False)
                        materialMachCenter.ItemCodes = SqlConnectionManager.GetStringValue(dreader("ItemCodes"), "", True)

                        machCenterList.Add(materialMachCenter)

                        ' The result becomes True after the first row is added. If reading throws
                        ' after some rows, those rows stay in the list, the method returns True,
                        ' and strMessage carries the error.
                        bRtn = True

                    End While

                End Using
            End Using
        Catch ex As System.Exception
            ' The failure is logged as a warning, and the message is also passed back to the
            ' caller.
            AppLogger.LogMsg(LogLevel.Warning, "GetMachineCharacteristics() failure: {0}", ex.Message)

            strMessage = ex.Message

        End Try

        ' False means either no row for the center or a failure before the first row. strMessage
        ' is the only way to tell these apart.
        Return bRtn

    End Function

    ''' <summary>
    ''' Same column mapping as GetMachineCenterInfoListByMachineCenter, but for every machine center,
    ''' sorted by center name. Keep the two mappings in step when MachineCenterFieldRequirements gains
    ''' or loses a column. Returns True only when the table has at least one row, and always gives
    ''' back a list.
    ''' </summary>
    Friend Shared Function GetMachineCenterInfoListAll(ByVal conn As SqlConnection, ByRef strMessage As String, ByRef machCenterList As List(Of MachineCenter)) As Boolean

        Dim bRtn As Boolean = False

        ' Created before the query, so an empty table or an error still leaves the caller with an
        ' empty list.
        machCenterList = New List(Of MachineCenter)

        Try
            Using cmd As SqlCommand = conn.CreateCommand
                cmd.CommandText = "SELECT mr.* FROM MachineCenterFieldRequirements AS mr " + _
                                  "ORDER BY MachineCenter ASC"

                ' conn must already be open, because no Open call is made on this path.
                Using dreader As SqlDataReader = cmd.ExecuteReader

                    While dreader.Read

                        Dim materialMachCenter As New MachineCenter

                        materialMachCenter.RecordId = SqlConnectionManager.GetIntegerValue(dreader("RecordID"), 0)
                        materialMachCenter.MachineCenter = SqlConnectionManager.GetStringValue(dreader("MachineCenter"), "", True)
                        materialMachCenter.MachineIDRequired = SqlConnectionManager.GetBooleanValue(dreader("MachineIdRequired"), False)
                        materialMachCenter.RunNumberRequired = SqlConnectionManager.GetBooleanValue(dreader("RunNumberRequired"), False)
                        materialMachCenter.StartTimeRequired = SqlConnectionManager.GetBooleanValue(dreader("StartTimeRequired"), False)
                        materialMachCenter.EndTimeRequired = SqlConnectionManager.GetBooleanValue(dreader("EndTimeRequired"), False)
                        materialMachCenter.ThicknessRequired = SqlConnectionManager.GetBooleanValue(dreader("ThicknessRequired"), False)
                        materialMachCenter.SpeciesRequired = SqlConnectionManager.GetBooleanValue(dreader("SpeciesRequired"), False)
                        materialMachCenter.GradeRequired = SqlConnectionManager.GetBooleanValue(dreader("GradeRequired"), False)
                        materialMachCenter.InputQuantityUnit = SqlConnectionManager.GetStringValue(dreader("InputQuantityUnit"), "", True)
                        materialMachCenter.OutputQuantityUnit = SqlConnectionManager.GetStringValue(dreader("OutputQuantityUnit"), "", True)
                        materialMachCenter.GlueUpRatioRequired = SqlConnectionManager.GetBooleanValue(dreader("GlueUpRatioRequired"), False)
                        materialMachCenter.OutputProductRequired = SqlConnectionManager.GetBooleanValue(dreader("OutputProductRequired"), False)
                        materialMachCenter.YieldRequired = SqlConnectionManager.GetBooleanValue(dreader("YieldRequired"), False)
                        materialMachCenter.Comment = SqlConnectionManager.GetStringValue(dreader("Comment"), "", True)
                        materialMachCenter.WidthRequired = SqlConnectionManager.GetBooleanValue(dreader("WidthRequired"), False)
                        materialMachCenter.ItemCodes = SqlConnectionManager.GetStringValue(dreader("ItemCodes"), "", True)

                        machCenterList.Add(materialMachCenter)

                        ' As in the single-center version, rows read before an exception stay in
                        ' the list, and the result can be True with strMessage set.
                        bRtn = True

                    End While

                End Using
            End Using
        Catch ex As System.Exception
            AppLogger.LogMsg(LogLevel.Warning, "GetMachineCharacteristics() failure: {0}", ex.Message)

            strMessage = ex.Message

        End Try

        Return bRtn

    End Function

    ''' <summary>
    ''' Inserts one TableSchedule row built from tableMaster's name, entry, description, status and
    ''' time stamp. Returns True when the insert affected at least one row. The outcome and any
    ''' exception go to the log, and nothing is passed back to the caller.
    ''' </summary>
    Friend Shared Function CreateTableScheduleUpdate(ByVal cmd As SqlCommand, ByVal tableMaster As TableMaster, ByVal newIdx As String) As Boolean

        Dim bRtn As Boolean = False

        Try
            AppLogger.LogMsg(LogLevel.Trace, "CreateTableScheduleUpdate :: Entry")

            ' The command is reused from the caller, so its earlier parameters are removed before
            ' this insert's five are added.
            cmd.Parameters.Clear()
            cmd.CommandText = "Insert into TableSchedule (TableName, TableEntry, Description, Status, TimeStamp) " +
                                "Values (@tablename, @tableentry, @description, @status, @timestamp)"

            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@tablename", tableMaster.TableName, 50, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@tableentry", tableMaster.TableEntry, 50, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@description", tableMaster.Description, 150, True))
            ' The status column is given a size of 10 here, far smaller than the 50 used for the
            ' production-run status.
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@status", tableMaster.Status, 10, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@timestamp", tableMaster.TimeStamp, True))

            Dim rowsAffected As Integer = 0

            ' A caller's open connection or transaction is kept as it is. A closed one is opened
            ' and then left open after the call.
            If cmd.Connection.State <> ConnectionState.Open Then
                cmd.Connection.Open()
            End If

            rowsAffected = cmd.ExecuteNonQuery
            ' These trace entries are written through LogMsgUncond, separately from the Entry
            ' trace above, which uses LogMsg.
            AppLogger.LogMsgUncond(LogLevel.Trace, "CreateTableScheduleUpdate :: Command Text: {0}", cmd.CommandText)
            AppLogger.LogMsgUncond(LogLevel.Trace, "CreateTableScheduleUpdate :: ExecuteNonQuery rows affected: {0}", rowsAffected.ToString())

            ' A successful insert reports 1 affected row. A trigger or server setting that changes
            ' the reported count would change the result.
            If rowsAffected > 0 Then
                bRtn = True
            End If

            AppLogger.LogMsgUncond(LogLevel.Trace, "CreateTableScheduleUpdate :: bRtn: {0}", bRtn.ToString())


        Catch ex As Exception
            bRtn = False
            newIdx = ex.Message


            ' The log entry carries tableMaster.ToString() together with the exception text, so
            ' the failing row can be identified from the log alone.
            AppLogger.LogMsg(LogLevel.Error, "Exception CreateTableScheduleUpdate. TableMaster: {0}, Ex.Mesage: {1}", tableMaster.ToString(), ex.Message)

        End Try

        ' False covers both zero rows affected and a thrown exception. The log entries above are
        ' what distinguish the two.
        Return bRtn

    End Function


End Class
