' Handles table-master writes and lookups plus station log-off and status calls. Every request
' opens its own SqlConnection and resolves the auth token to a StationMaster with
' GetStationByToken before doing any work. Public interface methods pass straight through to
' shared Internal* functions, so the same logic runs with or without a service instance. Inserts
' and updates run inside a named SqlTransaction that is committed only when the data helper
' reports success. Lookups turn the helper's outcome into DbNotConfigured, NoRecordsFound or a
' cleared response. A separate helper inserts one Evermark label row on a command the caller
' supplies.
Imports System.ServiceModel
Imports RenleTro.Velvalin.Core
Imports RenleTro.Data
Imports System.Data.SqlClient
Imports RenleTro.Logger

Partial Public Class WoodTRACKCoreService
    Implements ICoreService

    ''' <summary>
    ''' Declared Shared, so a handler attached here is tied to the type rather than to any single
    ''' service instance, and it hears events from all callers.
    ''' </summary>
    Public Shared Event ClientStatusUpdated As ClientStatusUpdatedDelegate
    Public Shared Event OnTransactionReceived As ClientTransactionReceivedDelegate
    Public Shared Event ClientConnectionStatusChanged As ClientConnectionChangeDelegate

#Region "File GalriTecCoreService_TableMaster.vb"

#Region "Table Master"

    ''' <summary>
    ''' Steps run in this order: open the connection, resolve the station, begin the transaction,
    ''' call AddTableMaster on the enlisted command, then commit or roll back. Any failure before
    ''' the transaction begins returns without touching the table.
    ''' </summary>
    Public Shared Function InternalTableMaster_Insert(AuthToken As String, pTableMaster As TableMaster) As CoreResponse

        Dim timer As Stopwatch = Stopwatch.StartNew()

        Dim methodName As String = GetMethodName()
        ' Each response starts as UnknownError with a placeholder message and is cleared only on a
        ' success path. A token that resolves to Nothing takes neither branch below, so the caller
        ' gets UnknownError back.
        Dim result As New CoreResponse(ErrorCode.UnknownError, "Hello")
        Dim station As StationMaster = Nothing
        ' Gates both the data call and the commit. It starts True, so only the helper's return
        ' value or a failed commit changes the outcome.
        Dim viable As Boolean = True

        Using cn As New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
            If OpenConnection(cn) Then
                Dim trans As SqlTransaction
                Dim cmd As SqlCommand = cn.CreateCommand()
                ' The station lookup runs on the same connection before BeginTransaction, so it is
                ' not part of the transaction that the rollback undoes.
                station = GetStationByToken(cn, AuthToken)

                If station Is Nothing Then
                Else
                    If station.IsError Then
                        result.SetError(station.ErrCode, station.ErrMsg)
                    Else
                        RaiseEvent ClientTransactionReceived(station, "TableMaster_Insert")

                        ' The transaction is started only after the station has been validated, so
                        ' a rejected token never opens one.
                        trans = cn.BeginTransaction("TableMaster_Insert")
                        ' With a local transaction pending, SqlClient refuses to execute a command
                        ' whose Transaction is not set. The command must be enlisted here, before
                        ' AddTableMaster uses it.
                        cmd.Transaction = trans

                        ' OK, we're green. Let's go ahead and submit the data.
                        If viable Then
                            result.ClearError()

                            AppLogger.LogMsg(LogLevel.Debug, "CORE: TableMaster_Insert")
                            ' AddTableMaster gets the command already bound to the transaction.
                            ' Its Boolean alone decides whether the work is committed below or
                            ' rolled back.
                            viable = AddTableMaster(cmd, pTableMaster, result.ErrMsg)
                        End If

                        If viable Then
                            ' Commit 
                            Try
                                ' Commit can throw, for example if the connection drops. In that
                                ' case the response reports TransactionError with the commit's
                                ' message and a rollback is attempted. If the rollback also fails,
                                ' that failure is only logged and the commit error stays in the
                                ' response.
                                trans.Commit()
                                result.ClearError()
                            Catch ex As Exception
                                AppLogger.LogMsg(LogLevel.Error, "CORE: TableMaster_Insert: An error occurred durring the commit - {0}", ex.Message)
                                result.SetError(ErrorCode.TransactionError, ex.Message)
                                Try
                                    viable = False
                                    trans.Rollback()
                                Catch ex2 As Exception
                                    AppLogger.LogMsg(LogLevel.Error, "CORE: TableMaster_Insert: An error occurred durring the rollback - {0}", ex2.Message)
                                End Try
                            End Try
                        Else
                            ' When the insert reports failure nothing is committed, and the
                            ' rollback discards whatever the command did inside the transaction.
                            ' The response carries the insert's message, if it gave one.
                            result.SetError(ErrorCode.TransactionError, result.ErrMsg)
                            Try
                                trans.Rollback()
                            Catch ex2 As Exception
                                AppLogger.LogMsg(LogLevel.Error, "CORE: TableMaster_Insert: An error occurred durring the rollback - {0}", ex2.Message)
                            End Try
                        End If
                    End If
                End If
            Else
                result.SetError(ErrorCode.DbNotConfigured, "The database connection failed to provide the requested information")
            End If
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Using
        timer.Stop()
        ' Write paths log the timestamp and auth token with the elapsed time. The read methods
        ' below log only the method name and the elapsed time.
        AppLogger.LogMsg(LogLevel.Debug, "[{0}][{1}][{2}] - Total Runtime ms:[{3}]", DateTime.Now.ToString, AuthToken, methodName, timer.ElapsedMilliseconds.ToString)
        ' Stamped on every path, including failures, so each response carries the server time at
        ' which it was finished.
        result.CurrentTime = DateTime.Now
        Return result
    End Function

    ''' <summary>
    ''' Same flow as the insert, with UpdateTableMaster in place of AddTableMaster.
    ''' </summary>
    Public Shared Function InternalTableMaster_Update(AuthToken As String, pTableMaster As TableMaster) As CoreResponse

        Dim timer As Stopwatch = Stopwatch.StartNew()

        Dim methodName As String = GetMethodName()
        Dim result As New CoreResponse(ErrorCode.UnknownError, "Hello")
        Dim station As StationMaster = Nothing
        Dim viable As Boolean = True

        Using cn As New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
            If OpenConnection(cn) Then
                Dim trans As SqlTransaction
                Dim cmd As SqlCommand = cn.CreateCommand()
                station = GetStationByToken(cn, AuthToken)

                If station Is Nothing Then
                Else
                    If station.IsError Then
                        result.SetError(station.ErrCode, station.ErrMsg)
                    Else
                        RaiseEvent ClientTransactionReceived(station, "TableMaster_Update")

                        trans = cn.BeginTransaction("TableMaster_Update")
                        cmd.Transaction = trans

                        ' OK, we're green. Let's go ahead and submit the data.
                        If viable Then
                            result.ClearError()

                            AppLogger.LogMsg(LogLevel.Debug, "CORE: TableMaster_Update")
                            ' The only step that differs from the insert. Its return value
                            ' likewise chooses between commit and rollback.
                            viable = UpdateTableMaster(cmd, pTableMaster, result.ErrMsg)
                        End If

                        If viable Then
                            ' Commit 
                            Try
                                trans.Commit()
                                result.ClearError()
                            Catch ex As Exception
                                AppLogger.LogMsg(LogLevel.Error, "CORE: TableMaster_Update: An error occurred durring the commit - {0}", ex.Message)
                                result.SetError(ErrorCode.TransactionError, ex.Message)
                                Try
                                    viable = False
                                    trans.Rollback()
                                Catch ex2 As Exception
                                    AppLogger.LogMsg(LogLevel.Error, "CORE: TableMaster_Update: An error occurred durring the rollback - {0}", ex2.Message)
                                End Try
                            End Try
                        Else
                            ' Reports TransactionError with whatever message the update left in
                            ' the response, then discards the transaction's work.
                            result.SetError(ErrorCode.TransactionError, result.ErrMsg)
                            Try
                                trans.Rollback()
                            Catch ex2 As Exception
                                AppLogger.LogMsg(LogLevel.Error, "CORE: TableMaster_Update: An error occurred durring the rollback - {0}", ex2.Message)
                            End Try
                        End If
                    End If
                End If
            Else
                result.SetError(ErrorCode.DbNotConfigured, "The database connection failed to provide the requested information")
            End If
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Using
        timer.Stop()
        AppLogger.LogMsg(LogLevel.Debug, "[{0}][{1}][{2}] - Total Runtime ms:[{3}]", DateTime.Now.ToString, AuthToken, methodName, timer.ElapsedMilliseconds.ToString)
        result.CurrentTime = DateTime.Now
        Return result
    End Function

    ''' <summary>
    ''' Instance entry point for the service contract. All logic lives in the shared function, so it
    ''' can also be called without a service instance.
    ''' </summary>
    Public Function TableMaster_Update(AuthToken As String, pTableMaster As TableMaster) As CoreResponse Implements ICoreService.TableMaster_Update
        Return InternalTableMaster_Update(AuthToken, pTableMaster)
    End Function

    ''' <summary>
    ''' A read with no transaction. The station check guards the query, and the branches below map
    ''' the helper's Boolean, its message and the size of the filled list to one of three outcomes.
    ''' </summary>
    Public Shared Function InternalTableMaster_GetByRecordId(AuthToken As String, RecordId As Integer) As CoreTableMasterResponse
        Dim timer As Stopwatch = Stopwatch.StartNew()

        Dim methodName As String = GetMethodName()
        Dim result As New CoreTableMasterResponse(ErrorCode.UnknownError, "Hello")
        Dim station As StationMaster = Nothing
        Dim out_Msg As String = String.Empty

        Using cn As New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
            If OpenConnection(cn) Then
                station = GetStationByToken(cn, AuthToken)

                ' An unresolved token falls through with no change, so the response is returned as
                ' UnknownError.
                If station Is Nothing Then
                ElseIf station.IsError Then
                    result.SetError(station.ErrCode, station.ErrMsg)
                Else
                    RaiseEvent ClientTransactionReceived(station, "TableMaster_GetByRecordId")

                    ' The helper fills result.TableMasterList and sets out_Msg only when the
                    ' query fails, so a failed query and an empty one are reported with different
                    ' codes; otherwise the list's count decides between NoRecordsFound and success.
                    If Not GetTableMasters(cn, RecordId, out_Msg, result.TableMasterList) AndAlso out_Msg <> String.Empty Then
                        result.SetError(ErrorCode.DbNotConfigured, "The database returned an error when extracting records")
                    ElseIf result.TableMasterList.Count < 1 Then
                        result.SetError(ErrorCode.NoRecordsFound, "No record was selected for the specified ID")
                    Else
                        ' OK, everything is A-ok and honey is in the oven. time to send it off.
                        result.ClearError()
                    End If
                End If

            Else
                result.SetError(ErrorCode.DbNotConfigured, "The database connection failed to provide the requested information")
            End If

        End Using

        timer.Stop()
        ' Unlike the write methods, this log line omits the auth token and the timestamp.
        AppLogger.LogMsg(LogLevel.Debug, "[{0}][{1}] - Total Runtime ms:[{2}]", (methodName), (timer.ElapsedMilliseconds.ToString))
        Return result
    End Function

    Public Function TableMaster_GetByRecordId(AuthToken As String, RecordId As Integer) As CoreTableMasterResponse Implements ICoreService.TableMaster_GetByRecordId
        Return InternalTableMaster_GetByRecordId(AuthToken, RecordId)
    End Function

    Public Shared Function InternalTableMaster_GetByTableName(AuthToken As String, TableName As String) As CoreTableMasterResponse
        Dim timer As Stopwatch = Stopwatch.StartNew()

        Dim methodName As String = GetMethodName()
        Dim result As New CoreTableMasterResponse(ErrorCode.UnknownError, "Hello")
        Dim station As StationMaster = Nothing
        Dim out_Msg As String = String.Empty

        Using cn As New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
            If OpenConnection(cn) Then
                station = GetStationByToken(cn, AuthToken)

                If station Is Nothing Then
                ElseIf station.IsError Then
                    result.SetError(station.ErrCode, station.ErrMsg)
                Else
                    RaiseEvent ClientTransactionReceived(station, "TableMaster_GetByTableName")

                    ' Worked cases: the helper returns False and sets out_Msg, giving
                    ' DbNotConfigured. It returns False with out_Msg left empty and the list
                    ' empty, giving NoRecordsFound. It returns False with out_Msg empty but two
                    ' rows in the list, which clears the response, because only a non-empty
                    ' message marks a query failure.
                    If Not GetTableMasterByName(cn, TableName, out_Msg, result.TableMasterList) AndAlso out_Msg <> String.Empty Then
                        result.SetError(ErrorCode.DbNotConfigured, "The database returned an error when extracting records")
                    ElseIf result.TableMasterList.Count < 1 Then
                        result.SetError(ErrorCode.NoRecordsFound, "No record was selected for the specified ID")
                    Else
                        ' OK, everything is A-ok and honey is in the oven. time to send it off.
                        result.ClearError()
                    End If
                End If

            Else
                result.SetError(ErrorCode.DbNotConfigured, "The database connection failed to provide the requested information")
            End If

        End Using

        timer.Stop()
        AppLogger.LogMsg(LogLevel.Debug, "[{0}][{1}] - Total Runtime ms:[{2}]", (methodName), (timer.ElapsedMilliseconds.ToString))
        Return result

    End Function

    Public Function TableMaster_GetByTableName(AuthToken As String, TableName As String) As CoreTableMasterResponse Implements ICoreService.TableMaster_GetByTableName
        Return InternalTableMaster_GetByTableName(AuthToken, TableName)
    End Function

    Public Shared Function InternalTableMaster_GetAll(AuthToken As String) As CoreTableMasterResponse

        Dim timer As Stopwatch = Stopwatch.StartNew()

        Dim methodName As String = GetMethodName()
        Dim result As New CoreTableMasterResponse(ErrorCode.UnknownError, "Hello")
        Dim station As StationMaster = Nothing
        Dim out_Msg As String = String.Empty

        Using cn As New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
            If OpenConnection(cn) Then
                station = GetStationByToken(cn, AuthToken)

                If station Is Nothing Then
                ElseIf station.IsError Then
                    result.SetError(station.ErrCode, station.ErrMsg)
                Else
                    RaiseEvent ClientTransactionReceived(station, "TableMaster_GetAll")

                    ' This overload of GetTableMasters takes no record id. The same three-way
                    ' mapping applies, with a plural message when nothing comes back.
                    If Not GetTableMasters(cn, out_Msg, result.TableMasterList) AndAlso out_Msg <> String.Empty Then
                        result.SetError(ErrorCode.DbNotConfigured, "The database returned an error when extracting records")
                    ElseIf result.TableMasterList.Count < 1 Then
                        result.SetError(ErrorCode.NoRecordsFound, "No records were selected")
                    Else
                        ' OK, everything is A-ok and honey is in the oven. time to send it off.
                        result.ClearError()
                    End If
                End If

            Else
                result.SetError(ErrorCode.DbNotConfigured, "The database connection failed to provide the requested information")
            End If

        End Using

        timer.Stop()
        AppLogger.LogMsg(LogLevel.Debug, "[{0}][{1}] - Total Runtime ms:[{2}]", (methodName), (timer.ElapsedMilliseconds.ToString))
        Return result
    End Function

    Public Function TableMaster_GetAll(AuthToken As String) As CoreTableMasterResponse Implements ICoreService.TableMaster_GetAll
        Return InternalTableMaster_GetAll(AuthToken)
    End Function

#End Region

#End Region

#Region "File GalriTecCoreService_Station.vb"

#Region "Session Management"

    ''' <summary>
    ''' Unsubscribe runs first and unconditionally, before the token is even checked. It therefore
    ''' happens even when the token resolves to no station.
    ''' </summary>
    Public Sub StationLogOff(AuthToken As String) Implements ICoreService.StationLogOff
        Unsubscribe()
        InternalStationLogOff(AuthToken)
    End Sub

    ''' <summary>
    ''' Returns nothing to the caller. Every failure, from a connection that will not open to an
    ''' unknown token, ends silently with no response and no event.
    ''' </summary>
    Friend Shared Sub InternalStationLogOff(AuthToken As String)
        Dim methodName As String = GetMethodName()
        Dim station As StationMaster = Nothing

        Using cn As New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
            If OpenConnection(cn) Then
                station = GetStationByToken(cn, AuthToken)

                ' No station, or a lookup error, stops the log-off here, so neither
                ' ClearStationToken nor the connection-changed event runs.
                If station Is Nothing OrElse station.IsError Then
                    Return
                End If

                ' OK, now we have two cases that things can go at this point
                ' First, we have a valid sessionID; We we need to go ahead and log them off.
                ' To log them off, we will:
                ' 1) Remove all events
                ' 2) Set the stationLogin record AsLoggedON = 0
                ' Secondly, we won't have a valid sessionID; In which case we don't need to do anything.

                If Not ClearStationToken(cn, station) Then
                    AppLogger.LogMsg(LogLevel.Warn, "The authtoken did not actually result in a station turning on. StationInformation:[{0}] DEBUG", station.ToString)
                End If

                ' This fires whenever the token resolved to a station. That includes the case
                ' where ClearStationToken returned False and only the warning above was
                ' written.
                RaiseEvent ClientConnectionChanged(station, False)

            End If
        End Using

    End Sub

#End Region

#Region "Status Management"

    Public Function SetStationStatus(AuthToken As String, Status As StationStatus) As CoreResponse Implements ICoreService.SetStationStatus
        Return InternalSetStationStatus(AuthToken, Status)
    End Function

    ''' <summary>
    ''' Nothing is written to the database here. The connection is opened only to resolve the token,
    ''' and a valid station raises a status-update event carrying the requested Status.
    ''' </summary>
    Friend Shared Function InternalSetStationStatus(AuthToken As String, Status As StationStatus) As CoreResponse
        Dim timer As Stopwatch = Stopwatch.StartNew()

        Dim methodName As String = GetMethodName()
        Dim result As New CoreResponse(ErrorCode.UnknownError, "Hello")
        Dim station As StationMaster = Nothing
        Using cn As New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
            If OpenConnection(cn) Then
                ' Step 1: Get the station's information
                station = GetStationByToken(cn, AuthToken)

                ' As in the table methods, a token that resolves to Nothing leaves the response at
                ' UnknownError.
                If station Is Nothing Then
                ElseIf station.IsError Then
                    result.SetError(station.ErrCode, station.ErrMsg)
                Else
                    ' At this point, we are 100% going to actually process the request.
                    ' Lets clear the current error flag
                    result.ClearError()

                    ' The event is raised after ClearError, so the response already reports
                    ' success before any handler runs.
                    RaiseEvent ClientStatusUpdate(station, Status)
                End If

            Else
                result.SetError(ErrorCode.DbNotConfigured, "The database connection failed to provide the requested information")
            End If
        End Using
        timer.Stop()
        ' The timer is stopped but its value is not logged in this method. Only CurrentTime is
        ' added to the response.
        result.CurrentTime = DateTime.Now
        Return result
    End Function

    ''' <summary>
    ''' Inserts one row into EvermarkLabels using the caller's command, so the row joins whatever
    ''' connection and transaction that command already carries. Returns True only when at least one
    ''' row is affected. Exceptions are caught, so callers must check the Boolean and out_Msg
    ''' instead of catching.
    ''' </summary>
    Friend Shared Function InsertNewEvermarkLabelForStation(ByVal sqlCmd As SqlCommand, ByVal label As VelvalinLabel, ByRef out_Msg As String) As Boolean
        Dim status As Boolean = False

        Try
            AppLogger.LogMsg(LogLevel.Debug, "Route Uploaded `ket Add")
            ' The command may come in carrying parameters from an earlier use. Clearing them
            ' avoids duplicate-name errors when the parameters below are added.
            sqlCmd.Parameters.Clear()

            ' There are 23 columns and 23 placeholders, matched by position in the VALUES list.
            ' The names do not follow a single sequence: @l32 is the fourth value and feeds LF,
            ' between @s2 for ProductSize and @b3 for BF. Any column added or removed needs a
            ' placeholder at the same position and a matching parameter.
            sqlCmd.CommandText = "INSERT INTO [dbo].[EvermarkLabels]
                                    ([LabelNum]
                                    ,[ItemCode]
                                    ,[ProductSize]
                                    ,[LF]
                                    ,[BF]
                                    ,[PC]
                                    ,[Lengths]
                                    ,[Width]
                                    ,[Species]
                                    ,[Grade]
                                    ,[Thickness]
                                    ,[Type]
                                    ,[Vendor]
                                    ,[WorkCenter]
                                    ,[CountedBy]
                                    ,[Ply]
                                    ,[Cap]
                                    ,[Fill]
                                    ,[NumOfFill]
                                    ,[DateField]
                                    ,[Direction]
                                    ,[MachineCenter]
                                    ,[MachineID])
                                 VALUES(
                                 	@l0, @i1, @s2, @l32, @b3, @p4, @l5, @w6, @s7, @g8, @t9, @t10, @v11, @w12, @c13, @p14, @c15, @f16, @n17, @d18, @d19, @m20, @m21
                                 )"
            ' LabelNum is the only parameter built with False as the last argument. ItemCode,
            ' next, is the only one sized 100; all others use 50.
            sqlCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@l0", label.LabelNum, 50, False))
            sqlCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@i1", label.ItemCode, 100, True))
            sqlCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@s2", label.ProductSize, 50, True))
            sqlCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@l32", label.LF, 50, True))
            sqlCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@b3", label.BF, 50, True))
            sqlCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@p4", label.PC, 50, True))
            sqlCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@l5", label.Lengths, 50, True))
            sqlCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@w6", label.Width, 50, True))
            sqlCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@s7", label.Species, 50, True))
            sqlCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@g8", label.Grade, 50, True))
            sqlCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@t9", label.Thickness, 50, True))
            sqlCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@t10", label.Type, 50, True))
            sqlCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@v11", label.Vendor, 50, True))
            sqlCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@w12", label.WorkCenter, 50, True))
            sqlCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@c13", label.CountedBy, 50, True))
            sqlCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@p14", label.Ply, 50, True))
            sqlCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@c15", label.Cap, 50, True))
            sqlCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@f16", label.Fill, 50, True))
            sqlCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@n17", label.NumOfFill, 50, True))
            sqlCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@d18", label.DateField, 50, True))
            sqlCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@d19", label.Direction, 50, True))
            sqlCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@m20", label.MachineCenter, 50, True))
            sqlCmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@m21", label.MachineID, 50, True))

            ' ExecuteNonQuery returns the number of rows affected. A count of zero leaves status
            ' False even though no exception was thrown, and out_Msg is then left untouched.
            status = sqlCmd.ExecuteNonQuery() > 0

            AppLogger.LogMsg(LogLevel.Debug, "Sql Insert successful status: {0}", status.ToString)
        Catch ex As Exception
            ' out_Msg is written only here, on an exception. On success the caller's value is
            ' never changed, so it should be cleared before the call if it is tested afterwards.
            out_Msg = ex.Message
            AppLogger.LogMsg(LogLevel.Fatal, "Sql Error: {0}", ex.Message)
        End Try
        Return status
    End Function

#End Region

#End Region

End Class
