' Reads unit master rows from SQL Server table-valued functions, selected by one production run, a
' range of run ids or a timestamp range, reads lot rows from GetSageUnitMasters, and saves a
' production run through a stored procedure. Each reader runs a parameterized SELECT on the
' caller's connection, maps each row into a new object, and reports its outcome through the
' Boolean return. Errors are logged and their text is copied into the ByRef message. The three
' unit-master readers share the same column mapping, so a column change must be made in all three.
' The save method works on a command the caller owns: it clears and refills that command's
' parameters and opens its connection if needed.
Imports System.Data.SqlClient
Imports RenleTro.Data
Imports RenleTro.Logger

Partial Public Class WoodTRACKCoreService
    Implements RenleTro.Velvalin.Core.ICoreService

    ''' <summary>
    ''' Calls the function for a single run id and returns True only if at least one row was read,
    ''' so an empty result and a failure both return False. In the empty case message keeps whatever
    ''' the caller passed in. The method never opens con. A closed connection makes ExecuteReader
    ''' throw, and that exception is caught, logged and returned as False.
    ''' </summary>
    Friend Shared Function GetUnitMastersForProductionRun(ByVal con As SqlConnection, ByVal prodRunId As Long, ByRef message As String, ByRef unitMasters As List(Of RenleTro.Velvalin.Core.UnitMaster)) As Boolean
        Dim result As Boolean = False

        ' The list is replaced before the query runs, so the caller's old list is never appended
        ' to. If reading fails partway, the list keeps the rows mapped before the exception.
        unitMasters = New List(Of RenleTro.Velvalin.Core.UnitMaster)()

        Try

            Using cmd As SqlCommand = con.CreateCommand()
                cmd.CommandText = "SELECT * FROM dbo.GetUnitMastersForProductionRun(@prodRunId);"
                ' AddWithValue infers the SQL type from the .NET value, so the Long id is sent as
                ' bigint.
                cmd.Parameters.AddWithValue("@prodRunId", prodRunId)

                Using rdr As SqlDataReader = cmd.ExecuteReader()
                    While (rdr.Read())
                        Dim unitMaster As New RenleTro.Velvalin.Core.UnitMaster()
                        ' Columns are read by name, so a column missing from the function's result
                        ' makes the indexer throw IndexOutOfRangeException and the whole call
                        ' fails through the catch.
                        unitMaster.RecId = RenleTro.Data.SqlConnectionManager.GetLongValue(rdr("RecId"), 0)
                        unitMaster.ProdRun = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("ProdRun"), "", True)
                        unitMaster.InboundUnit = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("InboundUnit"), "", True)
                        unitMaster.OutboundUnit = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("OutboundUnit"), "", True)
                        unitMaster.UMCost = RenleTro.Data.SqlConnectionManager.GetDecimalValue(rdr("UMCost"), 0)
                        unitMaster.TotalMaterialCost = RenleTro.Data.SqlConnectionManager.GetDecimalValue(rdr("TotalMaterialCost"), 0)
                        unitMaster.CountedBy = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("CountedBy"), "", True)
                        unitMaster.UnusedMaterialAmt = RenleTro.Data.SqlConnectionManager.GetIntegerValue(rdr("UnusedMaterialAmt"), 0)
                        unitMaster.MaterialUM = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("MaterialUM"), "", True)
                        unitMaster.ItemCode = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("ItemCode"), "", True)
                        unitMaster.Lengths = RenleTro.Data.SqlConnectionManager.GetIntegerValue(rdr("Lengths"), 0)
                        unitMaster.OutputProcess = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("OutputProcess"), "", True)
                        unitMaster.Vendor = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("Vendor"), "", True)
                        unitMaster.PO_Nbr = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("PO_Nbr"), "", True)
                        unitMaster.TimeStamp = RenleTro.Data.SqlConnectionManager.GetDateValue(rdr("TimeStamp"), New DateTime(1900, 1, 1))
                        unitMasters.Add(unitMaster)
                        ' This is set on the first row and never cleared. A failure after that row
                        ' therefore still returns True, with message set and a partial list.
                        result = True
                    End While
                End Using
            End Using
        Catch ex As Exception
            ' Only the exception's Message text reaches the caller; the stack trace goes no
            ' further than this log call.
            AppLogger.LogMsg(LogLevel.Warning, "GetUnitMasterForProductionRun: failure: {0}", ex.Message)
            message = ex.Message
        End Try

        Return result
    End Function

    Friend Shared Function GetUnitMastersForProductionRunRange(ByVal con As SqlConnection, ByVal prodRunFirstId As Long, ByVal prodRunLastId As Long, ByRef message As String, ByRef unitMasters As List(Of RenleTro.Velvalin.Core.UnitMaster)) As Boolean
        Dim result As Boolean = False

        unitMasters = New List(Of RenleTro.Velvalin.Core.UnitMaster)()

        Try

            Using cmd As SqlCommand = con.CreateCommand()
                cmd.CommandText = "SELECT * FROM dbo.GetUnitMastersForProductionRunRange(@prodRunId,@lastProdRunId);"
                cmd.Parameters.AddWithValue("@prodRunId", prodRunFirstId)
                cmd.Parameters.AddWithValue("@lastProdRunId", prodRunLastId)

                Using rdr As SqlDataReader = cmd.ExecuteReader()
                    While (rdr.Read())
                        Dim unitMaster As New RenleTro.Velvalin.Core.UnitMaster()
                        unitMaster.RecId = RenleTro.Data.SqlConnectionManager.GetLongValue(rdr("RecId"), 0)
                        unitMaster.ProdRun = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("ProdRun"), "", True)
                        unitMaster.InboundUnit = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("InboundUnit"), "", True)
                        unitMaster.OutboundUnit = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("OutboundUnit"), "", True)
                        unitMaster.UMCost = RenleTro.Data.SqlConnectionManager.GetDecimalValue(rdr("UMCost"), 0)
                        unitMaster.TotalMaterialCost = RenleTro.Data.SqlConnectionManager.GetDecimalValue(rdr("TotalMaterialCost"), 0)
                        unitMaster.CountedBy = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("CountedBy"), "", True)
                        unitMaster.UnusedMaterialAmt = RenleTro.Data.SqlConnectionManager.GetIntegerValue(rdr("UnusedMaterialAmt"), 0)
                        unitMaster.MaterialUM = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("MaterialUM"), "", True)
                        unitMaster.ItemCode = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("ItemCode"), "", True)
                        unitMaster.Lengths = RenleTro.Data.SqlConnectionManager.GetIntegerValue(rdr("Lengths"), 0)
                        unitMaster.OutputProcess = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("OutputProcess"), "", True)
                        unitMaster.Vendor = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("Vendor"), "", True)
                        unitMaster.PO_Nbr = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("PO_Nbr"), "", True)
                        unitMaster.TimeStamp = RenleTro.Data.SqlConnectionManager.GetDateValue(rdr("TimeStamp"), New DateTime(1900, 1, 1))
                        unitMasters.Add(unitMaster)
                        result = True
                    End While
                End Using

                ' This is set after the reader closes, so a query that completes with no rows
                ' still returns True. Here False means only that an exception occurred, and
                ' callers must check unitMasters.Count to detect an empty result.
                result = True
            End Using
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Warning, "GetUnitMasterForProductionRunRange: failure: {0}", ex.Message)
            message = ex.Message
        End Try

        Return result
    End Function

    Friend Shared Function GetUnitMastersForDateRange(ByVal con As SqlConnection, ByVal startDate As DateTime, ByVal endDate As DateTime, ByRef message As String, ByRef unitMasters As List(Of RenleTro.Velvalin.Core.UnitMaster)) As Boolean
        Dim result As Boolean = False

        unitMasters = New List(Of RenleTro.Velvalin.Core.UnitMaster)()

        Try

            Using cmd As SqlCommand = con.CreateCommand()
                cmd.CommandText = "SELECT * FROM dbo.GetUnitMastersForDateRange(@beginTimestamp,@endTimestamp);"
                ' AddWithValue sends a DateTime as SQL datetime. A value before 1 January 1753,
                ' such as DateTime.MinValue, throws when the command executes and ends up in the
                ' catch with result False.
                cmd.Parameters.AddWithValue("@beginTimestamp", startDate)
                cmd.Parameters.AddWithValue("@endTimestamp", endDate)

                Using rdr As SqlDataReader = cmd.ExecuteReader()
                    While (rdr.Read())
                        Dim unitMaster As New RenleTro.Velvalin.Core.UnitMaster()
                        unitMaster.RecId = RenleTro.Data.SqlConnectionManager.GetLongValue(rdr("RecId"), 0)
                        unitMaster.ProdRun = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("ProdRun"), "", True)
                        unitMaster.InboundUnit = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("InboundUnit"), "", True)
                        unitMaster.OutboundUnit = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("OutboundUnit"), "", True)
                        unitMaster.UMCost = RenleTro.Data.SqlConnectionManager.GetDecimalValue(rdr("UMCost"), 0)
                        unitMaster.TotalMaterialCost = RenleTro.Data.SqlConnectionManager.GetDecimalValue(rdr("TotalMaterialCost"), 0)
                        unitMaster.CountedBy = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("CountedBy"), "", True)
                        unitMaster.UnusedMaterialAmt = RenleTro.Data.SqlConnectionManager.GetIntegerValue(rdr("UnusedMaterialAmt"), 0)
                        unitMaster.MaterialUM = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("MaterialUM"), "", True)
                        unitMaster.ItemCode = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("ItemCode"), "", True)
                        unitMaster.Lengths = RenleTro.Data.SqlConnectionManager.GetIntegerValue(rdr("Lengths"), 0)
                        unitMaster.OutputProcess = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("OutputProcess"), "", True)
                        unitMaster.Vendor = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("Vendor"), "", True)
                        unitMaster.PO_Nbr = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("PO_Nbr"), "", True)
                        unitMaster.TimeStamp = RenleTro.Data.SqlConnectionManager.GetDateValue(rdr("TimeStamp"), New DateTime(1900, 1, 1))
                        unitMasters.Add(unitMaster)
                        result = True
                    End While
                End Using
            End Using
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Warning, "GetUnitMastersForDateRange: failure: {0}", ex.Message)
            message = ex.Message
        End Try

        Return result
    End Function

    Friend Shared Function GetSageUnitMasters(ByVal con As SqlConnection, lotSerial As String, ByRef message As String, ByRef sageUnitMasters As List(Of RenleTro.Velvalin.Core.SageUnitMaster)) As Boolean
        Dim result As Boolean = False

        sageUnitMasters = New List(Of RenleTro.Velvalin.Core.SageUnitMaster)()

        Try

            Using cmd As SqlCommand = con.CreateCommand()
                cmd.CommandText = "SELECT * FROM dbo.GetSageUnitMasters(@LotSerial);"
                cmd.Parameters.AddWithValue("@LotSerial", lotSerial)

                Using rdr As SqlDataReader = cmd.ExecuteReader()
                    While (rdr.Read())
                        Dim sageUnitMaster As New RenleTro.Velvalin.Core.SageUnitMaster
                        sageUnitMaster.RecId = RenleTro.Data.SqlConnectionManager.GetLongValue(rdr("RecId"), 0)
                        ' The LotSerial column fills LotSerialNo. LotSerial and PurchaseOrderNo
                        ' are the only strings here read with False as the third argument; every
                        ' other string uses True.
                        sageUnitMaster.LotSerialNo = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("LotSerial"), String.Empty, False)
                        sageUnitMaster.PurchaseOrderNo = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("PurchaseOrderNo"), String.Empty, False)
                        sageUnitMaster.UnitOfMeasure = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("UnitOfMeasure"), String.Empty, True)
                        sageUnitMaster.UnitCost = RenleTro.Data.SqlConnectionManager.GetDecimalValue(rdr("UnitCost"), 0)
                        sageUnitMaster.VendorNo = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("VendorNo"), String.Empty, True)
                        sageUnitMaster.ItemCode = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("ItemCode"), String.Empty, True)
                        ' LotQtyReceived is read as a decimal, whereas the quantity fields of
                        ' UnitMaster above are read as integers.
                        sageUnitMaster.LotQtyReceived = RenleTro.Data.SqlConnectionManager.GetDecimalValue(rdr("LotQtyReceived"), 0)
                        sageUnitMaster.ProcessDateTime = RenleTro.Data.SqlConnectionManager.GetDateValue(rdr("ProcessDateTime"), New DateTime(1900, 1, 1))
                        sageUnitMaster.Thickness = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("Thickness"), String.Empty, True)
                        sageUnitMaster.Species = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("Species"), String.Empty, True)
                        sageUnitMaster.Grade = RenleTro.Data.SqlConnectionManager.GetStringValue(rdr("Grade"), String.Empty, True)
                        sageUnitMasters.Add(sageUnitMaster)
                        result = True
                    End While
                End Using

                ' As in the range reader, this makes a query that completed with zero rows count
                ' as success.
                result = True
            End Using
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Warning, "GetSageUnitMasters: failure: {0}", ex.Message)
            message = ex.Message
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Runs dbo.SaveProductionRun through the caller's command, so it uses the connection on cmd
    ''' and any transaction already set there. It returns True only when the procedure reports at
    ''' least one affected row. Exceptions are not logged, unlike in the readers; only their message
    ''' text is copied out.
    ''' </summary>
    Friend Shared Function SaveProductionRun(cmd As SqlCommand, ByVal productionRun As RenleTro.Velvalin.Core.ProductionRunMaster, ByRef message As String) As Boolean
        Dim result As Boolean = False
        ' Missing dates, and dates earlier than this floor, are replaced by it before sending. For
        ' example, an OpenDate of Nothing becomes 1 January 1901, and so does the 1 January 1900
        ' default used by the readers above.
        Dim mindate As New DateTime(1901, 1, 1)

        Try
            ' The command may come from earlier calls, so clearing its parameters keeps them from
            ' being sent along with the ones added here.
            cmd.Parameters.Clear()

            ' The procedure is called by name, with the named parameters below.
            cmd.CommandText = "[dbo].[SaveProductionRun]"
            ' CommandType stays StoredProcedure after this method returns. A caller that reuses
            ' cmd for SQL text must set it back to CommandType.Text.
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@prodRun", productionRun.ProdRun, 50, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@machineID", productionRun.MachineID, 100, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@machineCenter", productionRun.MachineCenter, 100, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@stationName", productionRun.StationName, 50, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@inboundUnits", productionRun.InboundUnits, 12, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@outboundUnits", productionRun.OutboundUnits, 12, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@username", productionRun.User, 50, True))
            ' OrElse short-circuits, so the comparison runs only when OpenDate has a value. This
            ' guarantees that .Value on the next line cannot throw. The replacement is written
            ' into productionRun itself.
            If (Not productionRun.OpenDate.HasValue) OrElse (productionRun.OpenDate < mindate) Then productionRun.OpenDate = mindate
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@openDate", productionRun.OpenDate.Value, True))
            ' Clamps CloseDate the same way, so a run with no close date is sent as 1 January 1901
            ' rather than as null.
            If (Not productionRun.CloseDate.HasValue) OrElse (productionRun.CloseDate < mindate) Then productionRun.CloseDate = mindate
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@closeDate", productionRun.CloseDate.Value, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@ProdRunStatus", productionRun.Status, 50, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@InputMaterial", productionRun.InputMaterial, 100, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@OutputMaterial", productionRun.OutputMaterial, 100, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@SavedInboundUnits", productionRun.SavedInboundUnits, 12, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@SavedOutboundUnits", productionRun.SavedOutboundUnits, 12, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@UnusedMaterialAmt", productionRun.MaterialUM, 50, True))
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@ProductSize", productionRun.ProductSize, 100, True))
            ' TimeStamp is clamped with no HasValue test, so only the lower bound applies to it.
            If (productionRun.TimeStamp < mindate) Then productionRun.TimeStamp = mindate
            cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@TimeStamp", productionRun.TimeStamp, True))

            ' The connection is opened only if it is not already open. A connection opened here is
            ' not closed by this method, so closing it is left to whoever owns cmd.
            If (cmd.Connection.State <> ConnectionState.Open) Then cmd.Connection.Open()

            ' ExecuteNonQuery returns the number of affected rows. If the procedure runs with SET
            ' NOCOUNT ON, it returns -1 and this method reports False.
            result = (cmd.ExecuteNonQuery() > 0)
        Catch ex As Exception
            ' Errors from building the parameters or from executing the procedure both land here.
            result = False
            message = ex.Message
        End Try

        Return result
    End Function

End Class
