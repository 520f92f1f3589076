Imports System.ServiceModel
Imports RenleTro.Database
Imports RenleTro.Velvalin.Core
Imports RenleTro.Logger
Imports System.Data.SqlClient

Partial Public Class WoodTRACKCoreService
    Implements ICoreService

    ''' <summary>
    ''' Looks up one ticket label by its label number for an authenticated station. The response
    ''' starts as an Unhandled error and is cleared only when a label is found, and every other path
    ''' replaces that error with a specific one.
    ''' </summary>
    Public Shared Function InternalTicketLog_GetByLabelNum(ByVal AuthToken As String, ByVal LabelNum As String) As CoreTicketLogResponse
        '
        '   Instruments the processing time for this utility function.
        Dim cStopWatch As Stopwatch = Stopwatch.StartNew()
        ' Captured at the start and written with the elapsed time at the end, and the log line
        ' also carries the literal method name.
        Dim strMethodName As String = GetMethodName()
        '
        '   Declares the response object, initializes the error object for an unhandled error.
        Dim pResponse As CoreTicketLogResponse = New CoreTicketLogResponse(ErrorCode.Unhandled, CSSTR_UNHANDLED)
        '
        '   Declares the client authentication object.
        Dim pClientData As StationMaster = Nothing
        '
        '   Declares the message string object.
        Dim strMsg As String = String.Empty
        '
        '   Declares the Velvalin Label object.
        Dim pVelvalinLabel As VelvalinLabel = Nothing
        '
        '   Attempts the data access call within a scoped database connection container.
        Using cConn As New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
            Dim strError As String = ""
            ' Authentication needs the open connection, so a failed open skips it and returns the
            ' connection error instead.
            If (OpenConnection(cConn, strError)) Then
                '
                '   Checks the client authentication and role values.
                pClientData = GetStationByToken(cConn, AuthToken)
                ' Both a Nothing result and a result flagged IsError count as failed
                ' authentication, and neither the event nor any data access follows.
                If (pClientData IsNot Nothing AndAlso pClientData.IsError = False) Then
                    '
                    '   Signals that a client transaction has been conducted.
                    RaiseEvent ClientTransactionReceived(pClientData, "InternalTicketLog_GetByLabelNum")
                    '
                    '   Triggers the data access object to query the Ticket Log record.
                    If (GetVelvalinLabelById(cConn, LabelNum, strMsg, pVelvalinLabel) = False) Then
                        ' A False result with an empty strMsg is read as "no matching row". A
                        ' non-empty strMsg is read as a query failure and mapped to
                        ' DatabaseQueryFailed. The data call must keep to this convention for the
                        ' two cases to be told apart.
                        If (strMsg = String.Empty) Then
                            pResponse.SetError(ErrorCode.NoRecordsFound, "The query to get the Ticket Log " +
                                               "record found no matching records for the specified Inbound Unit.")
                        Else
                            pResponse.SetError(ErrorCode.DatabaseQueryFailed, "The WoodTRACKDA.TicketLog_GetByLabelNum() method call failed for the specified Label Number: " + LabelNum)
                        End If
                    Else
                        ' The data call can also return True with no label, and that case is
                        ' reported as DatabaseNullResults rather than as success.
                        If (pVelvalinLabel Is Nothing) Then
                            pResponse.SetError(ErrorCode.DatabaseNullResults, "The Ticket Log record with the specified Label Number found no matching database records.")
                        Else
                            pResponse.TicketResponse = pVelvalinLabel
                            pResponse.ClearError()
                        End If
                    End If
                Else
                    If (pClientData Is Nothing OrElse pClientData.IsError = True) Then
                        pResponse.SetError(ErrorCode.UserAuthenticationFailed, CSSTR_AUTHUSER)
                    End If
                End If
            Else
                pResponse.SetError(ErrorCode.UserAuthenticationFailed, CSSTR_DBCONNFAILED)
            End If
        End Using
        '
        '   Stops the processing time instrumentation.
        cStopWatch.Stop()
        '
        '   Logs the response time of this service method call.
        AppLogger.LogMsg(LogLevel.Debug, "InternalTicketLog_GetByLabelNum - {0} executed in {1} ms.", strMethodName, cStopWatch.ElapsedMilliseconds.ToString())
        '
        '   Returns the Outcome object value.
        Return pResponse

    End Function

    ''' <summary>
    ''' Contract entry point that only forwards to the Shared implementation, so the same logic can
    ''' run without a service instance.
    ''' </summary>
    Public Function TicketLog_GetHighestLabelNum(ByVal AuthToken As String, ByVal Direction As String) As CoreTicketLogResponse Implements ICoreService.TicketLog_GetHighestLabelNum
        Return InternalTicketLog_GetHighestLabelNum(AuthToken, Direction)
    End Function

    ''' <summary>
    ''' Returns the label number the data access call produces for Direction, zero-padded for FG and
    ''' CB. It uses the same authenticate, query and log steps as the label lookup.
    ''' </summary>
    Public Shared Function InternalTicketLog_GetHighestLabelNum(ByVal AuthToken As String, ByVal Direction As String) As CoreTicketLogResponse

        ' Elapsed time covers opening the connection, authentication and the query. No path
        ' returns early, so the duration is logged once per call, though an exception thrown
        ' inside would skip the log.
        Dim cStopWatch As Stopwatch = Stopwatch.StartNew()
        Dim strMethodName As String = GetMethodName()
        '
        '   Declares the response object, initializes the error object for an unhandled error.
        Dim pResponse As CoreTicketLogResponse = New CoreTicketLogResponse(ErrorCode.Unhandled, CSSTR_UNHANDLED)
        '
        '   Declares the client authentication object.
        Dim pClientData As StationMaster = Nothing
        '
        '   Declares the message string object.
        Dim strMsg As String = String.Empty
        '
        '   Declares the Label Number string.
        Dim strLabelNum As String = String.Empty
        '
        '   Attempts the data access call within a scoped database connection container.
        Using cConn As New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
            Dim strError As String = ""
            If (OpenConnection(cConn, strError)) Then
                '
                '   Checks the client authentication and role values.
                pClientData = GetStationByToken(cConn, AuthToken)
                If (pClientData IsNot Nothing AndAlso pClientData.IsError = False) Then
                    '
                    '   Signals that a client transaction has been conducted.
                    RaiseEvent ClientTransactionReceived(pClientData, "InternalTicketLog_GetHighestLabelNum")
                    '
                    '   Triggers the data access object to query the highest Label Number.
                    If (GetHighestLabelNum(cConn, Direction, strMsg, strLabelNum) = False) Then
                        ' Same convention as in InternalTicketLog_GetByLabelNum: an empty strMsg
                        ' means nothing was found, and a non-empty one means the query failed.
                        If (strMsg = String.Empty) Then
                            pResponse.SetError(ErrorCode.UserAuthenticationFailed, "The query to get the Ticket Log " +
                                               "record found no matching records for the specified Inbound Unit.")
                        Else
                            pResponse.SetError(ErrorCode.DatabaseQueryFailed, "The WoodTRACKDA.TicketLog_GetHighestLabelNum() method call failed for the specified Direction: " + Direction)
                        End If
                    Else
                        ' A True result with an empty or Nothing label number is treated as no
                        ' data, so padding never runs on an empty value.
                        If (String.IsNullOrEmpty(strLabelNum)) Then
                            pResponse.SetError(ErrorCode.DatabaseNullResults, "The Ticket Log Label Num generation with the specified Direction found no matching database records.")
                        Else
                            ' Only "FG" and "CB" get a formatted label. FG pads to six digits and
                            ' CB to five, so a raw value of "42" becomes "000042" or "00042".
                            ' PadLeft never truncates, so a value already longer than the width,
                            ' such as "1234567", is returned unchanged. For any other Direction,
                            ' LabelNum is left unset, yet the error is still cleared below.
                            If (Direction = "FG") Then
                                pResponse.LabelNum = strLabelNum.ToString().PadLeft(6, "0"c)
                            ElseIf (Direction = "CB") Then
                                pResponse.LabelNum = strLabelNum.ToString().PadLeft(5, "0"c)
                            End If

                            pResponse.ClearError()
                        End If
                    End If
                Else
                    If (pClientData Is Nothing OrElse pClientData.IsError = True) Then
                        pResponse.SetError(ErrorCode.UserAuthenticationFailed, CSSTR_AUTHUSER)
                    End If
                End If
            Else
                pResponse.SetError(ErrorCode.UserAuthenticationFailed, CSSTR_DBCONNFAILED)
            End If
        End Using
        '
        '   Stops the processing time instrumentation.
        cStopWatch.Stop()
        '
        '   Logs the response time of this service method call.
        AppLogger.LogMsg(LogLevel.Debug, "InternalTicketLog_GetHighestLabelNum - {0} executed in {1} ms.", strMethodName, cStopWatch.ElapsedMilliseconds.ToString())
        '
        '   Returns the Outcome object value.
        Return pResponse
    End Function

    ''' <summary>
    ''' Contract entry point that forwards to InternalFGItemCode_GetAll unchanged.
    ''' </summary>
    Public Function FGItemCode_GetAll(ByVal AuthToken As String) As CoreFGItemCodeLogResponse Implements ICoreService.FGItemCode_GetAll
        Return InternalFGItemCode_GetAll(AuthToken)
    End Function

    ''' <summary>
    ''' Returns all FG item codes for an authenticated station and takes no filter argument.
    ''' </summary>
    Public Shared Function InternalFGItemCode_GetAll(ByVal AuthToken As String) As CoreFGItemCodeLogResponse

        '
        '   Instruments the processing time for this utility function.
        Dim cStopWatch As Stopwatch = Stopwatch.StartNew()
        Dim strMethodName As String = GetMethodName()
        '
        '   Declares the response object, initializes the error object for an unhandled error.
        Dim pResponse As CoreFGItemCodeLogResponse = New CoreFGItemCodeLogResponse(ErrorCode.Unhandled, CSSTR_UNHANDLED)
        '
        '   Declares the client authentication object.
        Dim pClientData As StationMaster = Nothing
        '
        '   Declares the message string object.
        Dim strMsg As String = String.Empty
        Dim strLabelNum As String = String.Empty

        '
        '   Attempts the data access call within a scoped database connection container.
        Using cConn As New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
            Dim strError As String = ""
            If (OpenConnection(cConn, strError)) Then
                '
                '   Checks the client authentication and role values.
                pClientData = GetStationByToken(cConn, AuthToken)
                If (pClientData IsNot Nothing AndAlso pClientData.IsError = False) Then
                    '
                    '   Signals that a client transaction has been conducted.
                    RaiseEvent ClientTransactionReceived(pClientData, "InternalFGItemCode_GetAll")
                    '
                    '   Triggers the data access object to query all FG Item Code records.
                    If (GetFGItemCodeList(cConn, strMsg, pResponse.FGItemCodeList) = False) Then
                        If (strMsg = String.Empty) Then
                            pResponse.SetError(ErrorCode.NoRecordsFound, "The query to get the Information " +
                                               "record found no matching records for the specified Inbound Unit.")
                        Else
                            pResponse.SetError(ErrorCode.DatabaseQueryFailed, "The CoreDA.Information_GetAIByInboundUnit() method call failed for the specified Inbound Unit: ")
                        End If
                    Else
                        ' Success is reported even if the list is empty. pResponse.FGItemCodeList
                        ' is passed straight to the data call, so whatever it holds afterwards is
                        ' what the caller receives.
                        pResponse.ClearError()
                    End If
                Else
                    If (pClientData Is Nothing OrElse pClientData.IsError = True) Then
                        pResponse.SetError(ErrorCode.UserAuthenticationFailed, CSSTR_AUTHUSER)
                    End If
                End If
            Else
                pResponse.SetError(ErrorCode.UserAuthenticationFailed, CSSTR_DBCONNFAILED)
            End If
        End Using
        '
        '   Stops the processing time instrumentation.
        cStopWatch.Stop()
        '
        '   Logs the response time of this service method call.
        AppLogger.LogMsg(LogLevel.Debug, "InternalFGItemCode_GetAll - {0} executed in {1} ms.", strMethodName, cStopWatch.ElapsedMilliseconds.ToString())
        '
        '   Returns the Outcome object value.
        Return pResponse

    End Function


    ''' <summary>
    ''' Contract entry point, and the whole transaction is handled inside InternalUnitMaster_Insert.
    ''' </summary>
    Public Function UnitMaster_Insert(ByVal AuthToken As String, ByVal pUnitMaster As UnitMaster) As CoreResponse Implements ICoreService.UnitMaster_Insert
        Return InternalUnitMaster_Insert(AuthToken, pUnitMaster)
    End Function

    ''' <summary>
    ''' Inserts one Unit Master record inside a local transaction. bDoCommit starts True, so the
    ''' insert always runs once the caller authenticates, and its return value alone decides between
    ''' Commit and Rollback. A failed insert or Commit is set on the response; a failed Commit is
    ''' logged and followed by a Rollback attempt, and a failed Rollback is only logged, so neither
    ''' exception reaches the caller. pResponse.ErrMsg is handed straight to the data access call.
    ''' </summary>
    Public Shared Function InternalUnitMaster_Insert(ByVal AuthToken As String, ByVal pUnitMaster As UnitMaster) As CoreResponse
        '
        '   Instruments the processing time for this utility function.
        Dim cStopWatch As Stopwatch = Stopwatch.StartNew()
        Dim strMethodName As String = GetMethodName()
        '
        '   Declares the response object, initializes the error object for an unhandled error.
        Dim pResponse As CoreResponse = New CoreResponse(ErrorCode.Unhandled, CSSTR_UNHANDLED)
        '
        '   Declares the client authentication object.
        Dim pClientData As StationMaster = Nothing
        '
        '   Declares the commit flags.
        Dim bDoCommit As Boolean = True
        '
        '   Declares the data store connection object.
        Using pConn As New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
            Dim strError As String = ""
            If (OpenConnection(pConn, strError)) Then
                '
                '   Create a SQL Command object and possibly start a database transaction.
                Dim pCmd As SqlCommand = pConn.CreateCommand
                '
                '   Checks the client authentication and role values.
                pClientData = GetStationByToken(pConn, AuthToken)
                ' Authentication runs on the open connection before the transaction begins, so the
                ' station lookup is not part of the transaction. Once BeginTransaction is called,
                ' ADO.NET requires every command on this connection to carry that transaction,
                ' which is why pCmd.Transaction is assigned before the data access call.
                If (pClientData IsNot Nothing AndAlso pClientData.IsError = False) Then
                    '
                    '   Signals that a client transaction has been conducted.
                    RaiseEvent ClientTransactionReceived(pClientData, "InternalUnitMaster_Insert")
                    '
                    '   Creates and initializes the transaction object.
                    Dim pTran As SqlTransaction = pConn.BeginTransaction("InternalUnitMaster_Insert")
                    '
                    '   Assigns the Transaction state to the SQL Command objects.
                    pCmd.Transaction = pTran
                    '
                    '   If the commit property is true the action forms are executed on the database.
                    If (bDoCommit = True) Then
                        '
                        '   Clears the Response object error state.
                        pResponse.ClearError()
                        '
                        '   Logs the initial transaction status.
                        AppLogger.LogMsg(LogLevel.Debug, "Entering the data store transaction with a TRUE Commit value.")
                        '
                        '   Triggers the data access object to persist the Unit Master record.
                        bDoCommit = InsertNewUnitMaster(pCmd, pUnitMaster, pResponse.ErrMsg)
                        '
                    End If
                    '
                    '   Evaluates the persistence status and commits the database changes, if
                    '   True.
                    If (bDoCommit = True) Then
                        '
                        '   Attempts to commit and dispose the Transaction object.
                        Try
                            '
                            '   Attempts to commit the Transaction object.
                            pTran.Commit()
                            '
                            '   Clears the error data from the response object.
                            pResponse.ClearError()
                        Catch pEx As Exception
                            '
                            '   Logs the Exception details.
                            AppLogger.LogMsg(LogLevel.Error, "Exception caught during data store COMMIT operation.", pEx.Message)
                            pResponse.SetError(ErrorCode.TransactionError, pEx.Message)
                            '
                            '   Attempts to roll back the transaction.
                            Try
                                '
                                '   Resets the commit flag.
                                bDoCommit = False
                                '
                                '   Rolls back the database changes.
                                pTran.Rollback()
                                '
                            Catch pRollbackEx As Exception
                                '
                                '   Logs the Exception details.
                                AppLogger.LogMsg(LogLevel.Error, "Exception caught during data store ROLLBACK operation.", pRollbackEx.Message)
                            End Try
                        End Try
                    Else
                        '
                        '   Sets the error, with the data access message if it gave one.
                        pResponse.SetError(ErrorCode.TransactionError, pResponse.ErrMsg)
                        '
                        '   Attempts to roll back the transaction.
                        Try
                            '
                            '   Rolls back the database changes.
                            pTran.Rollback()
                            '
                        Catch pRollbackEx As Exception
                            '
                            '   Logs the Exception details.
                            AppLogger.LogMsg(LogLevel.Error, "Exception caught during data store ROLLBACK operation.", pRollbackEx.Message)
                        End Try
                    End If
                Else
                    If (pClientData Is Nothing OrElse pClientData.IsError = True) Then
                        pResponse.SetError(ErrorCode.UserAuthenticationFailed, CSSTR_AUTHUSER)
                    End If
                End If
            Else
                pResponse.SetError(ErrorCode.UserAuthenticationFailed, "Unable to open a connection to the data store.")
            End If
            If (pConn.State = ConnectionState.Open) Then pConn.Close()
        End Using
        '
        '   Stops the processing time instrumentation.
        cStopWatch.Stop()
        '
        '   Logs the response time of this service method call.
        AppLogger.LogMsg(LogLevel.Debug, "{0} - InternalUnitMaster_Insert - {1} executed in {2} ms.", DateTime.Now.ToString(),
                              strMethodName, cStopWatch.ElapsedMilliseconds.ToString())
        '
        '   Sets the values that are returned to all calling implementations.
        pResponse.CurrentTime = DateTime.Now
        '
        '   Returns the Outcome object value.
        Return pResponse
    End Function

    ''' <summary>
    ''' Contract entry point, and the whole transaction is handled inside InternalUnitMaster_Update.
    ''' </summary>
    Public Function UnitMaster_Update(ByVal AuthToken As String, ByVal pUnitMaster As UnitMaster) As CoreResponse Implements ICoreService.UnitMaster_Update
        Return InternalUnitMaster_Update(AuthToken, pUnitMaster)
    End Function

    ''' <summary>
    ''' Follows the same flow as InternalUnitMaster_Insert, with UnitMaster_Update as the data step
    ''' and the transaction named after this method.
    ''' </summary>
    Public Shared Function InternalUnitMaster_Update(ByVal AuthToken As String, ByVal pUnitMaster As UnitMaster) As CoreResponse
        '
        '   Instruments the processing time for this utility function.
        Dim cStopWatch As Stopwatch = Stopwatch.StartNew()
        Dim strMethodName As String = GetMethodName()
        '
        '   Declares the response object, initializes the error object for an unhandled error.
        Dim pResponse As CoreResponse = New CoreResponse(ErrorCode.Unhandled, CSSTR_UNHANDLED)
        '
        '   Declares the client authentication object.
        Dim pClientData As StationMaster = Nothing
        '
        '   Declares the commit flags.
        Dim bDoCommit As Boolean = True
        '
        '   Declares the data store connection object.
        Using pConn As New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
            Dim strError As String = ""
            If (OpenConnection(pConn, strError)) Then
                '
                '   Create a SQL Command object and possibly start a database transaction.
                Dim pCmd As SqlCommand = pConn.CreateCommand
                '
                '   Checks the client authentication and role values.
                pClientData = GetStationByToken(pConn, AuthToken)
                If (pClientData IsNot Nothing AndAlso pClientData.IsError = False) Then
                    '
                    '   Signals that a client transaction has been conducted.
                    RaiseEvent ClientTransactionReceived(pClientData, "InternalUnitMaster_Update")
                    '
                    '   Creates and initializes the transaction object.
                    Dim pTran As SqlTransaction = pConn.BeginTransaction("InternalUnitMaster_Update")
                    '
                    '   Assigns the Transaction state to the SQL Command objects.
                    pCmd.Transaction = pTran
                    '
                    '   If the commit property is true the action forms are executed on the database.
                    If (bDoCommit = True) Then
                        '
                        '   Clears the Response object error state.
                        pResponse.ClearError()
                        '
                        '   Logs the initial transaction status.
                        AppLogger.LogMsg(LogLevel.Debug, "Entering the data store transaction with a TRUE Commit value.")
                        '
                        '   Triggers the data access object to persist the Unit Master record.
                        bDoCommit = UpdateUnitMaster(pCmd, pUnitMaster, pResponse.ErrMsg)
                        '
                    End If
                    '
                    '   Evaluates the persistence status and commits the database changes, if
                    '   True.
                    If (bDoCommit = True) Then
                        '
                        '   Attempts to commit and dispose the Transaction object.
                        Try
                            '
                            '   Attempts to commit the Transaction object.
                            pTran.Commit()
                            '
                            '   Clears the error data from the response object.
                            pResponse.ClearError()
                        Catch pEx As Exception
                            '
                            '   Logs the Exception details.
                            AppLogger.LogMsg(LogLevel.Error, "Exception caught during data store COMMIT operation.", pEx.Message)
                            pResponse.SetError(ErrorCode.TransactionError, pEx.Message)
                            '
                            '   Attempts to roll back the transaction.
                            Try
                                '
                                '   Resets the commit flag.
                                bDoCommit = False
                                '
                                '   Rolls back the database changes.
                                pTran.Rollback()
                                '
                            Catch pRollbackEx As Exception
                                '
                                '   Logs the Exception details.
                                AppLogger.LogMsg(LogLevel.Error, "Exception caught during data store ROLLBACK operation.", pRollbackEx.Message)
                            End Try
                        End Try
                    Else
                        '
                        '   Sets the error, with the data access message if it gave one.
                        pResponse.SetError(ErrorCode.TransactionError, pResponse.ErrMsg)
                        '
                        '   Attempts to roll back the transaction.
                        Try
                            '
                            '   Rolls back the database changes.
                            pTran.Rollback()
                            '
                        Catch pRollbackEx As Exception
                            '
                            '   Logs the Exception details.
                            AppLogger.LogMsg(LogLevel.Error, "Exception caught during data store ROLLBACK operation.", pRollbackEx.Message)
                        End Try
                    End If
                Else
                    If (pClientData Is Nothing OrElse pClientData.IsError = True) Then
                        pResponse.SetError(ErrorCode.UserAuthenticationFailed, CSSTR_AUTHUSER)
                    End If
                End If
            Else
                pResponse.SetError(ErrorCode.UserAuthenticationFailed, "Unable to open a connection to the data store.")
            End If
            If (pConn.State = ConnectionState.Open) Then pConn.Close()
        End Using
        '
        '   Stops the processing time instrumentation.
        cStopWatch.Stop()
        '
        '   Logs the response time of this service method call.
        AppLogger.LogMsg(LogLevel.Debug, "{0} - InternalUnitMaster_Update - {1} executed in {2} ms.", DateTime.Now.ToString(),
                              strMethodName, cStopWatch.ElapsedMilliseconds.ToString())
        '
        '   Sets the values that are returned to all calling implementations.
        pResponse.CurrentTime = DateTime.Now
        '
        '   Returns the Outcome object value.
        Return pResponse
    End Function

    ''' <summary>
    ''' Contract entry point that forwards the inbound unit number unchanged.
    ''' </summary>
    Public Function UnitMaster_GetByInboundUnit(ByVal AuthToken As String, ByVal InboundUnit As Long) As CoreUnitMasterResponse Implements ICoreService.UnitMaster_GetByInboundUnit
        Return InternalUnitMaster_GetByInboundUnit(AuthToken, InboundUnit)
    End Function

    ''' <summary>
    ''' Returns the Unit Master records for one inbound unit and treats an empty result as
    ''' NoRecordsFound.
    ''' </summary>
    Public Shared Function InternalUnitMaster_GetByInboundUnit(ByVal AuthToken As String, ByVal InboundUnit As Long) As CoreUnitMasterResponse
        '
        '   Instruments the processing time for this utility function.
        Dim cStopWatch As Stopwatch = Stopwatch.StartNew()
        Dim strMethodName As String = GetMethodName()
        '
        '   Declares the response object, initializes the error object for an unhandled error.
        Dim pResponse As CoreUnitMasterResponse = New CoreUnitMasterResponse(ErrorCode.Unhandled, CSSTR_UNHANDLED)
        '
        '   Declares the client authentication object.
        Dim pClientData As StationMaster = Nothing
        '
        '   Declares the message string object.
        Dim strMsg As String = String.Empty
        '
        '   Attempts the data access call within a scoped database connection container.
        Using cConn As New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
            Dim strError As String = ""
            If (OpenConnection(cConn, strError)) Then
                '
                '   Checks the client authentication and role values.
                pClientData = GetStationByToken(cConn, AuthToken)
                If (pClientData IsNot Nothing AndAlso pClientData.IsError = False) Then
                    '
                    '   Signals that a client transaction has been conducted.
                    RaiseEvent ClientTransactionReceived(pClientData, "InternalUnitMaster_GetByInboundUnit")
                    '
                    '   Triggers the data access object to query the Unit Master records.
                    If (GetUnitMastersForProductionRun(cConn, InboundUnit, strMsg, pResponse.UnitMasterList) = False) Then
                        ' As in the ticket lookups, an empty strMsg means no row was found, and a
                        ' non-empty one means the call failed.
                        If (strMsg = String.Empty) Then
                            pResponse.SetError(ErrorCode.NoRecordsFound, "The query for all UnitMaster records by Inbound Unit found no matching database records.")
                        Else
                            pResponse.SetError(ErrorCode.UserAuthenticationFailed, "The WoodTRACKDA.UnitMaster_GetByInboundUnit() method call failed for the specified Inbound Unit value.")
                        End If
                    Else
                        ' An empty list counts as an error here. Count is read directly, so
                        ' UnitMasterList must not be Nothing once the data call returns True.
                        If (pResponse.UnitMasterList.Count < 1) Then
                            pResponse.SetError(ErrorCode.DatabaseNullResults, "The query for all UnitMaster records by Inbound Unit found no matching database records.")
                        Else
                            pResponse.ClearError()
                        End If
                    End If
                Else
                    If (pClientData Is Nothing OrElse pClientData.IsError = True) Then
                        pResponse.SetError(ErrorCode.UserAuthenticationFailed, CSSTR_AUTHUSER)
                    End If
                End If
            Else
                pResponse.SetError(ErrorCode.UserAuthenticationFailed, CSSTR_DBCONNFAILED)
            End If
        End Using
        '
        '   Stops the processing time instrumentation.
        cStopWatch.Stop()
        '
        '   Logs the response time of this service method call.
        AppLogger.LogMsg(LogLevel.Debug, "InternalUnitMaster_GetByInboundUnit - {0} executed in {1} ms.", strMethodName, cStopWatch.ElapsedMilliseconds.ToString())
        '
        '   Returns the Outcome object value.
        Return pResponse

    End Function

    ''' <summary>
    ''' Contract entry point that forwards both unit numbers unchanged.
    ''' </summary>
    Public Function UnitMaster_GetByInboundAndOutboundUnit(ByVal AuthToken As String, ByVal InboundUnit As Long, ByVal OutboundUnit As Long) As CoreUnitMasterResponse Implements ICoreService.UnitMaster_GetByInboundAndOutboundUnit
        Return InternalUnitMaster_GetByInboundAndOutboundUnit(AuthToken, InboundUnit, OutboundUnit)
    End Function

    ''' <summary>
    ''' Returns the Unit Master records matching both unit numbers, and an empty result is still a
    ''' success.
    ''' </summary>
    Public Shared Function InternalUnitMaster_GetByInboundAndOutboundUnit(ByVal AuthToken As String, ByVal InboundUnit As Long, ByVal OutboundUnit As Long) As CoreUnitMasterResponse
        '
        '   Instruments the processing time for this utility function.
        Dim cStopWatch As Stopwatch = Stopwatch.StartNew()
        Dim strMethodName As String = GetMethodName()
        '
        '   Declares the response object, initializes the error object for an unhandled error.
        Dim pResponse As CoreUnitMasterResponse = New CoreUnitMasterResponse(ErrorCode.Unhandled, CSSTR_UNHANDLED)
        '
        '   Declares the client authentication object.
        Dim pClientData As StationMaster = Nothing
        '
        '   Declares the message string object.
        Dim strMsg As String = String.Empty
        '
        '   Attempts the data access call within a scoped database connection container.
        Using cConn As New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
            Dim strError As String = ""
            If (OpenConnection(cConn, strError)) Then
                '
                '   Checks the client authentication and role values.
                pClientData = GetStationByToken(cConn, AuthToken)
                If (pClientData IsNot Nothing AndAlso pClientData.IsError = False) Then
                    '
                    '   Signals that a client transaction has been conducted.
                    RaiseEvent ClientTransactionReceived(pClientData, "InternalUnitMaster_GetByInboundAndOutboundUnit")
                    '
                    '   Triggers the data access object to query the Unit Master records.
                    If (GetUnitMastersForProductionRunRange(cConn, InboundUnit, OutboundUnit, strMsg, pResponse.UnitMasterList) = False) Then
                        pResponse.SetError(ErrorCode.UserAuthenticationFailed, "The WoodTRACKDA.UnitMaster_GetByInboundAndOutboundUnit() method call failed for the specified Inbound Unit value.")
                    Else

                        ' A True result clears the error even when UnitMasterList is empty, so
                        ' callers must check the list size themselves, unlike
                        ' InternalUnitMaster_GetByInboundUnit.
                        pResponse.ClearError()
                    End If
                Else
                    If (pClientData Is Nothing OrElse pClientData.IsError = True) Then
                        pResponse.SetError(ErrorCode.UserAuthenticationFailed, CSSTR_AUTHUSER)
                    End If
                End If
            Else
                pResponse.SetError(ErrorCode.UserAuthenticationFailed, CSSTR_DBCONNFAILED)
            End If
        End Using
        '
        '   Stops the processing time instrumentation.
        cStopWatch.Stop()
        '
        '   Logs the response time of this service method call.
        AppLogger.LogMsg(LogLevel.Debug, "InternalUnitMaster_GetByInboundAndOutboundUnit - {0} executed in {1} ms.", strMethodName, cStopWatch.ElapsedMilliseconds.ToString())
        '
        '   Returns the Outcome object value.
        Return pResponse

    End Function

    ''' <summary>
    ''' Forwards both dates unchanged, and no check that StartDate precedes EndDate is made here.
    ''' </summary>
    Public Function UnitMaster_GetByDateRange(ByVal AuthToken As String, ByVal StartDate As Date, ByVal EndDate As Date) As CoreUnitMasterResponse Implements ICoreService.UnitMaster_GetByDateRange
        Return InternalUnitMaster_GetByDateRange(AuthToken, StartDate, EndDate)
    End Function

End Class
