' Serves unit master, production run and machine center requests; each interface method hands off
' to a Shared Internal function that does the work. The Internal functions all follow the same
' path: open a SQL connection, resolve the auth token to a StationMaster on that connection, raise
' ClientTransactionReceived, call one data helper, then set the response's error state and log the
' elapsed time. Each response is built in an error state (Unknown with the generic transaction
' message), and only an explicit ClearError turns it into success, so any path that skips
' ClearError reports a failure. The two write paths wrap their helper in a named SQL transaction
' and either commit or roll back. The read paths use no transaction.
Imports System.ServiceModel
Imports System.Reflection
Imports RenleTro.Velvalin.Core
Imports RenleTro.Logger
Imports RenleTro.Logger.AppLogger
Imports System.Data
Imports System.Data.SqlClient

Partial Public Class WoodTRACKCoreService
    Implements ICoreService


    '**INTERNAL SERVICE METHODS**
    Public Shared Function InternalUnitMaster_GetByDateRange(AuthToken As String, ByVal StartDate As Date, ByVal EndDate As DateTime) As CoreUnitMasterResponse
        Dim sw As Stopwatch = Stopwatch.StartNew
        Dim sSource As String = MethodBase.GetCurrentMethod.Name

        ' The response starts as a failure. It becomes a success only after the read succeeds and
        ' returns at least one row, so every other way out of the Using block returns an error.
        Dim retval As New CoreUnitMasterResponse(ErrorCode.Unknown, CoreRetMsgs.GenericReturnMsgs.TransactionError)

        Dim stnInfo As StationMaster = Nothing
        Dim userMsg As String = String.Empty

        ' The _ReturnRetval label sits inside this Using block, so each GoTo still reaches End
        ' Using and the connection is disposed on every exit.
        Using conn As SqlConnection = New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
            Dim sTitle As String = ""
            If OpenConnection(conn, sTitle) Then
                ' The token is resolved on the same open connection as the data read. A Nothing
                ' result and a station flagged IsError are both treated as bad credentials.
                stnInfo = GetStationByToken(conn, AuthToken)
                If stnInfo IsNot Nothing AndAlso stnInfo.IsError = False Then
                    ' The event is raised only after the station is valid and before the read.
                    ' Listeners therefore see every authenticated call, including ones whose read
                    ' then fails.
                    RaiseEvent ClientTransactionReceived(stnInfo, Reflection.MethodInfo.GetCurrentMethod.Name)
                    ' The helper fills retval.UnitMasterList in place. A False return becomes
                    ' TransactionError with a fixed mapping-data message.
                    If Not GetUnitMastersForDateRange(conn, StartDate, EndDate, userMsg, retval.UnitMasterList) Then
                        retval.SetError(ErrorCode.TransactionError, "Error attempting to get mapping data.")
                        GoTo _ReturnRetval
                    End If

                    'added check for count of items in list
                    If retval.UnitMasterList.Count < 1 Then
                        ' A read that succeeds but yields zero rows is not a success. For example,
                        ' a date range with no units returns ErrorCode.NoRecordsFound.
                        retval.SetError(ErrorCode.NoRecordsFound, "No records found.")
                        GoTo _ReturnRetval
                    End If
                    retval.ClearError()
                ElseIf stnInfo Is Nothing OrElse stnInfo.IsError = True Then
                    ' This condition is the exact complement of the If above, so this branch runs
                    ' whenever the token did not resolve to a usable station. Bad credentials use
                    ' TransactionError with the InvalidCredentials message rather than a separate
                    ' error code.
                    retval.SetError(ErrorCode.TransactionError, CoreRetMsgs.SecurityMessages.InvalidCredentials)
                    GoTo _ReturnRetval
                End If
            Else
                ' A connection that fails to open gets the same code and message the response was
                ' created with.
                retval.SetError(ErrorCode.TransactionError, CoreRetMsgs.GenericReturnMsgs.TransactionError)
                GoTo _ReturnRetval
            End If
_ReturnRetval:
        End Using

        sw.Stop()

        ' This line is logged on every outcome, success or failure. For example:
        ' "InternalUnitMaster_GetByDateRange completed. Time to complete: 37".
        LogMsg(LogLevel.Debug, "{0} completed. Time to complete: {1}", sSource, sw.ElapsedMilliseconds.ToString)

        Return retval
    End Function

    ''' <summary>
    ''' This is the interface entry point. The work lives in a Shared function so other server code
    ''' can run it without a service instance.
    ''' </summary>
    Public Function SageUnitMaster_GetByUnitID(AuthToken As String, ByVal UnitID As String) As CoreSageUnitMasterResponse Implements ICoreService.SageUnitMaster_GetByUnitID
        Return InternalSageUnitMaster_GetByUnitID(AuthToken, UnitID)
    End Function
    Public Shared Function InternalSageUnitMaster_GetByUnitID(AuthToken As String, ByVal UnitID As String) As CoreSageUnitMasterResponse
        Dim sw As Stopwatch = Stopwatch.StartNew
        Dim sSource As String = MethodBase.GetCurrentMethod.Name

        Dim retval As New CoreSageUnitMasterResponse(ErrorCode.Unknown, CoreRetMsgs.GenericReturnMsgs.TransactionError)
        Dim stnInfo As StationMaster = Nothing
        Dim userMsg As String = String.Empty

        Using conn As SqlConnection = New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
            Dim sTitle As String = ""
            If OpenConnection(conn, sTitle) Then
                stnInfo = GetStationByToken(conn, AuthToken)
                If stnInfo IsNot Nothing AndAlso stnInfo.IsError = False Then
                    RaiseEvent ClientTransactionReceived(stnInfo, Reflection.MethodInfo.GetCurrentMethod.Name)
                    ' Unlike the other list reads here, no row-count check follows. An empty
                    ' SageUnitMasterList still reaches ClearError and returns success with zero
                    ' items.
                    If Not GetSageUnitMasters(conn, UnitID, userMsg, retval.SageUnitMasterList) Then
                        retval.SetError(ErrorCode.TransactionError, "Error attempting to get mapping data.")
                        GoTo _ReturnRetval
                    End If
                    retval.ClearError()
                ElseIf stnInfo Is Nothing OrElse stnInfo.IsError = True Then
                    retval.SetError(ErrorCode.TransactionError, CoreRetMsgs.SecurityMessages.InvalidCredentials)
                    GoTo _ReturnRetval
                End If
            Else
                retval.SetError(ErrorCode.TransactionError, CoreRetMsgs.GenericReturnMsgs.TransactionError)
                GoTo _ReturnRetval
            End If
_ReturnRetval:
        End Using

        sw.Stop()

        LogMsg(LogLevel.Debug, "{0} completed. Time to complete: {1}", sSource, sw.ElapsedMilliseconds.ToString)

        Return retval
    End Function
    Public Function ProductionRunMaster_Insert(AuthToken As String, ByVal pProductionRunMaster As ProductionRunMaster) As CoreResponse Implements ICoreService.ProductionRunMaster_Insert
        Return InternalProductionRunMaster_Insert(AuthToken, pProductionRunMaster)
    End Function
    Public Shared Function InternalProductionRunMaster_Insert(AuthToken As String, ByVal pProductionRunMaster As ProductionRunMaster) As CoreResponse
        Dim sw As Stopwatch = Stopwatch.StartNew
        Dim sSource As String = MethodBase.GetCurrentMethod.Name

        Dim retval As New CoreResponse(ErrorCode.Unknown, CoreRetMsgs.GenericReturnMsgs.TransactionError)
        Dim stnInfo As StationMaster = Nothing
        Dim isSuccess As Boolean = True

        Using conn As SqlConnection = New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
            Dim sTitle As String = ""
            If OpenConnection(conn, sTitle) Then
                ' The command is created before authentication but is used only after a
                ' transaction has been attached to it.
                Dim SqlCmd As SqlCommand = conn.CreateCommand
                stnInfo = GetStationByToken(conn, AuthToken)
                If stnInfo IsNot Nothing AndAlso stnInfo.IsError = False Then
                    RaiseEvent ClientTransactionReceived(stnInfo, Reflection.MethodInfo.GetCurrentMethod.Name)
                    ' The transaction is named after the current method and begins only after the
                    ' token check, so a bad token never opens one.
                    Dim tkTrans As SqlTransaction = conn.BeginTransaction(Reflection.MethodInfo.GetCurrentMethod.Name)
                    ' ADO.NET requires a command on a connection with a pending local transaction
                    ' to carry that transaction, or execution throws. This assignment must
                    ' therefore come before the save.
                    SqlCmd.Transaction = tkTrans

                    If isSuccess Then
                        ' The error state is cleared before the save, so the response reflects
                        ' only this save's outcome and not the generic message it was created
                        ' with.
                        retval.ClearError()
                        LogMsg(LogLevel.Debug, "Inserting data.")
                        ' SaveProductionRun receives the command bound to tkTrans. Statements run
                        ' through that command are committed or rolled back together with the
                        ' branches below.
                        isSuccess = SaveProductionRun(SqlCmd, pProductionRunMaster, retval.ErrMsg)
                    End If

                    If isSuccess Then
                        ' Commit exceptions are caught, logged and set on the response, then a
                        ' rollback is attempted. Neither exception leaves the method, so the
                        ' caller gets a response object rather than a fault.
                        Try
                            tkTrans.Commit()
                            ' Success is set only after Commit returns, so a commit that throws
                            ' leaves the response carrying the exception's message.
                            retval.ClearError()
                        Catch ex As Exception
                            LogMsg(LogLevel.Error, "Commit Exception Type: {0}", ex.Message)
                            retval.SetError(ErrorCode.TransactionError, ex.Message)
                            Try
                                ' isSuccess is set to False before the rollback is attempted. It
                                ' therefore reflects the failed commit even if Rollback itself
                                ' throws.
                                isSuccess = False
                                tkTrans.Rollback()
                            Catch ex2 As Exception
                                LogMsg(LogLevel.Error, "Rollback Exception Type: {0}", ex2.Message)
                            End Try
                        End Try
                    Else
                        ' This rollback undoes anything the insert wrote before it failed, so
                        ' no partial run record is left behind. The response carries the
                        ' insert's message, if it gave one.
                        retval.SetError(ErrorCode.TransactionError, retval.ErrMsg)
                        Try
                            tkTrans.Rollback()
                        Catch ex2 As Exception
                            LogMsg(LogLevel.Error, "Rollback Exception Type: {0}", ex2.Message)
                        End Try
                    End If
                ElseIf stnInfo Is Nothing OrElse stnInfo.IsError = True Then
                    retval.SetError(ErrorCode.TransactionError, CoreRetMsgs.SecurityMessages.InvalidCredentials)
                    ' The credentials failure jumps to the label explicitly. A connection that
                    ' failed to open reaches the same label by falling through the Else branch.
                    GoTo _ReturnRetval
                End If
            Else
                retval.SetError(ErrorCode.TransactionError, CoreRetMsgs.GenericReturnMsgs.TransactionError)
            End If
_ReturnRetval:
            ' The state check closes only a connection that actually opened. End Using disposes it
            ' either way.
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
        End Using

        sw.Stop()

        ' The format places argument {2} (sSource) first and {3} (elapsed ms) last, with {0} the
        ' timestamp in parentheses and {1} unused. For example:
        ' "InternalProductionRunMaster_Insert(timestamp) completed. Time to complete: 42".
        LogMsg(LogLevel.Debug, "{2}({0}) completed. Time to complete: {3}", DateTime.Now.ToString, "***", sSource, sw.ElapsedMilliseconds.ToString)

        ' CurrentTime is stamped after the connection is closed, on every outcome including bad
        ' credentials and a failed open.
        retval.CurrentTime = DateTime.Now()
        Return retval
    End Function
    Public Function ProductionRunMaster_Update(AuthToken As String, ByVal pProductionRunMaster As ProductionRunMaster) As CoreResponse Implements ICoreService.ProductionRunMaster_Update
        Return InternalProductionRunMaster_Update(AuthToken, pProductionRunMaster)
    End Function
    Public Shared Function InternalProductionRunMaster_Update(AuthToken As String, ByVal pProductionRunMaster As ProductionRunMaster) As CoreResponse
        Dim sw As Stopwatch = Stopwatch.StartNew
        Dim sSource As String = MethodBase.GetCurrentMethod.Name

        Dim retval As New CoreResponse(ErrorCode.Unknown, CoreRetMsgs.GenericReturnMsgs.TransactionError)
        Dim stnInfo As StationMaster = Nothing
        Dim isSuccess As Boolean = True

        Using conn As SqlConnection = New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
            Dim sTitle As String = ""
            If OpenConnection(conn, sTitle) Then
                Dim SqlCmd As SqlCommand = conn.CreateCommand
                stnInfo = GetStationByToken(conn, AuthToken)
                If stnInfo IsNot Nothing AndAlso stnInfo.IsError = False Then
                    RaiseEvent ClientTransactionReceived(stnInfo, Reflection.MethodInfo.GetCurrentMethod.Name)
                    Dim tkTrans As SqlTransaction = conn.BeginTransaction(Reflection.MethodInfo.GetCurrentMethod.Name)
                    SqlCmd.Transaction = tkTrans

                    If isSuccess Then
                        retval.ClearError()
                        LogMsg(LogLevel.Debug, "Inserting data.")
                        ' The transaction handling matches the insert path exactly; only the
                        ' helper differs. A change to commit or rollback behaviour belongs in both
                        ' functions.
                        isSuccess = UpdateProductionRunMaster(SqlCmd, pProductionRunMaster, retval.ErrMsg)
                    End If

                    If isSuccess Then
                        Try
                            tkTrans.Commit()
                            retval.ClearError()
                        Catch ex As Exception
                            LogMsg(LogLevel.Error, "Commit Exception Type: {0}", ex.Message)
                            retval.SetError(ErrorCode.TransactionError, ex.Message)
                            Try
                                isSuccess = False
                                tkTrans.Rollback()
                            Catch ex2 As Exception
                                LogMsg(LogLevel.Error, "Rollback Exception Type: {0}", ex2.Message)
                            End Try
                        End Try
                    Else
                        ' The response keeps whatever text UpdateProductionRunMaster left in
                        ' ErrMsg. The rollback that follows discards anything the helper wrote
                        ' before failing, so no partial update is kept.
                        retval.SetError(ErrorCode.TransactionError, retval.ErrMsg)
                        Try
                            tkTrans.Rollback()
                        Catch ex2 As Exception
                            LogMsg(LogLevel.Error, "Rollback Exception Type: {0}", ex2.Message)
                        End Try
                    End If
                ElseIf stnInfo Is Nothing OrElse stnInfo.IsError = True Then
                    retval.SetError(ErrorCode.TransactionError, CoreRetMsgs.SecurityMessages.InvalidCredentials)
                    GoTo _ReturnRetval
                End If
            Else
                retval.SetError(ErrorCode.TransactionError, CoreRetMsgs.GenericReturnMsgs.TransactionError)
            End If
_ReturnRetval:
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
        End Using

        sw.Stop()

        LogMsg(LogLevel.Debug, "{2}({0}) completed. Time to complete: {3}", DateTime.Now.ToString, "***", sSource, sw.ElapsedMilliseconds.ToString)

        ' As with the insert, the timestamp is set on success and on every failure before the
        ' response is returned.
        retval.CurrentTime = DateTime.Now()
        Return retval
    End Function

    Public Function ProductionRunMaster_GetByMachineCenterAndMachineID(AuthToken As String, ByVal MachineCenter As String, ByVal MachineID As String) As CoreProductionRunMasterResponse Implements ICoreService.ProductionRunMaster_GetByMachineCenterAndMachineID
        Return InternalProductionRunMaster_GetByMachineCenterAndMachineID(AuthToken, MachineCenter, MachineID)
    End Function
    Public Shared Function InternalProductionRunMaster_GetByMachineCenterAndMachineID(AuthToken As String, ByVal MachineCenter As String, ByVal MachineID As String) As CoreProductionRunMasterResponse
        Dim sw As Stopwatch = Stopwatch.StartNew
        Dim sSource As String = MethodBase.GetCurrentMethod.Name

        Dim retval As New CoreProductionRunMasterResponse(ErrorCode.Unknown, CoreRetMsgs.GenericReturnMsgs.TransactionError)
        Dim stnInfo As StationMaster = Nothing
        Dim userMsg As String = String.Empty
        Dim productionRunInfo As ProductionRunMaster = Nothing

        Using conn As SqlConnection = New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
            Dim sTitle As String = ""
            If OpenConnection(conn, sTitle) Then
                stnInfo = GetStationByToken(conn, AuthToken)
                If stnInfo IsNot Nothing AndAlso stnInfo.IsError = False Then
                    RaiseEvent ClientTransactionReceived(stnInfo, Reflection.MethodInfo.GetCurrentMethod.Name)
                    ' The helper yields a single ProductionRunMaster through productionRunInfo. A
                    ' True return that leaves it Nothing means no run matched the machine center
                    ' and machine ID.
                    If Not GetProdRunMaster(conn, MachineCenter, MachineID, userMsg, productionRunInfo) Then
                        retval.SetError(ErrorCode.TransactionError, "Error attempting to get ProductionRunMaster data.")
                        GoTo _ReturnRetval
                    End If
                    If productionRunInfo Is Nothing Then
                        ' A successful lookup that found nothing is reported as NoRecordsFound
                        ' rather than as a transaction error.
                        retval.SetError(ErrorCode.NoRecordsFound, "No records found.")
                        GoTo _ReturnRetval
                    End If
                    retval.ClearError()
                    ' The single record is wrapped in a one-element list so this response has the
                    ' same shape as the list reads. One matching run gives ProductionRunList.Count
                    ' = 1. The list is assigned only on this success path.
                    retval.ProductionRunList = New List(Of ProductionRunMaster)({productionRunInfo})
                ElseIf stnInfo Is Nothing OrElse stnInfo.IsError = True Then
                    retval.SetError(ErrorCode.TransactionError, CoreRetMsgs.SecurityMessages.InvalidCredentials)
                    GoTo _ReturnRetval
                End If
            Else
                retval.SetError(ErrorCode.TransactionError, CoreRetMsgs.GenericReturnMsgs.TransactionError)
                GoTo _ReturnRetval
            End If
_ReturnRetval:
        End Using

        sw.Stop()
        LogMsg(LogLevel.Debug, "{0} completed. Time to complete: {1}", sSource, sw.ElapsedMilliseconds.ToString)

        Return retval
    End Function
    Public Function MachineCenterInfo_GetByMachineCenter(AuthToken As String, ByVal MachineCenter As String) As CoreMachineCenterResponse Implements ICoreService.MachineCenterInfo_GetByMachineCenter
        Return InternalMachineCenterInfo_GetByMachineCenter(AuthToken, MachineCenter)
    End Function
    Public Shared Function InternalMachineCenterInfo_GetByMachineCenter(AuthToken As String, ByVal MachineCenter As String) As CoreMachineCenterResponse
        Dim sw As Stopwatch = Stopwatch.StartNew
        Dim sSource As String = MethodBase.GetCurrentMethod.Name

        Dim retval As New CoreMachineCenterResponse(ErrorCode.Unknown, CoreRetMsgs.GenericReturnMsgs.TransactionError)
        Dim stnInfo As StationMaster = Nothing
        Dim userMsg As String = String.Empty

        Using conn As SqlConnection = New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
            Dim sTitle As String = ""
            If OpenConnection(conn, sTitle) Then
                stnInfo = GetStationByToken(conn, AuthToken)
                If stnInfo IsNot Nothing AndAlso stnInfo.IsError = False Then
                    RaiseEvent ClientTransactionReceived(stnInfo, Reflection.MethodInfo.GetCurrentMethod.Name)
                    ' The results are filtered by the given machine center, and the helper fills
                    ' retval.MachineCenterList in place.
                    If Not GetMachineCenterInfoListByMachineCenter(conn, MachineCenter, userMsg, retval.MachineCenterList) Then
                        retval.SetError(ErrorCode.TransactionError, "Error attempting to get MachineCenterInfo data.")
                        GoTo _ReturnRetval
                    End If

                    'added check for count of items in list
                    If retval.MachineCenterList.Count < 1 Then
                        ' For example, an unknown machine center yields an empty list and
                        ' therefore NoRecordsFound, not success.
                        retval.SetError(ErrorCode.NoRecordsFound, "No records found.")
                        GoTo _ReturnRetval
                    End If
                    retval.ClearError()
                ElseIf stnInfo Is Nothing OrElse stnInfo.IsError = True Then
                    retval.SetError(ErrorCode.TransactionError, CoreRetMsgs.SecurityMessages.InvalidCredentials)
                    GoTo _ReturnRetval
                End If
            Else
                retval.SetError(ErrorCode.TransactionError, CoreRetMsgs.GenericReturnMsgs.TransactionError)
                GoTo _ReturnRetval
            End If
_ReturnRetval:
        End Using

        sw.Stop()

        LogMsg(LogLevel.Debug, "{0} completed. Time to complete: {1}", sSource, sw.ElapsedMilliseconds.ToString)

        Return retval
    End Function
    Public Function MachineCenterInfo_GetAll(AuthToken As String) As CoreMachineCenterResponse Implements ICoreService.MachineCenterInfo_GetAll
        Return InternalMachineCenterInfo_GetAll(AuthToken)
    End Function
    Public Shared Function InternalMachineCenterInfo_GetAll(AuthToken As String) As CoreMachineCenterResponse
        Dim sw As Stopwatch = Stopwatch.StartNew
        Dim sSource As String = MethodBase.GetCurrentMethod.Name

        Dim retval As New CoreMachineCenterResponse(ErrorCode.Unknown, CoreRetMsgs.GenericReturnMsgs.TransactionError)
        Dim stnInfo As StationMaster = Nothing
        Dim userMsg As String = String.Empty

        Using conn As SqlConnection = New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
            Dim sTitle As String = ""
            If OpenConnection(conn, sTitle) Then
                stnInfo = GetStationByToken(conn, AuthToken)
                If stnInfo IsNot Nothing AndAlso stnInfo.IsError = False Then
                    RaiseEvent ClientTransactionReceived(stnInfo, Reflection.MethodInfo.GetCurrentMethod.Name)
                    ' No filter is applied, so every row the helper returns goes into the
                    ' response. An empty result is turned into NoRecordsFound by the check below.
                    If Not GetMachineCenterInfoListAll(conn, userMsg, retval.MachineCenterList) Then
                        retval.SetError(ErrorCode.TransactionError, "Error attempting to get MachineCenterInfo data.")
                        GoTo _ReturnRetval
                    End If

                    'added check for count of items in list
                    If retval.MachineCenterList.Count < 1 Then
                        retval.SetError(ErrorCode.NoRecordsFound, "No records found.")
                        GoTo _ReturnRetval
                    End If
                    retval.ClearError()
                ElseIf stnInfo Is Nothing OrElse stnInfo.IsError = True Then
                    retval.SetError(ErrorCode.TransactionError, CoreRetMsgs.SecurityMessages.InvalidCredentials)
                    GoTo _ReturnRetval
                End If
            Else
                retval.SetError(ErrorCode.TransactionError, CoreRetMsgs.GenericReturnMsgs.TransactionError)
                GoTo _ReturnRetval
            End If
_ReturnRetval:
        End Using

        sw.Stop()

        LogMsg(LogLevel.Debug, "{0} completed. Time to complete: {1}", sSource, sw.ElapsedMilliseconds.ToString)

        Return retval
    End Function
    ''' <summary>
    ''' This follows the same pattern as the other interface methods: the work is handed to a Shared
    ''' Internal function that does its own authentication and connection handling.
    ''' </summary>
    Public Function TableMaster_Insert(AuthToken As String, ByVal pTableMaster As TableMaster) As CoreResponse Implements ICoreService.TableMaster_Insert
        Return InternalTableMaster_Insert(AuthToken, pTableMaster)
    End Function

End Class 'WoodTRACKCoreService
