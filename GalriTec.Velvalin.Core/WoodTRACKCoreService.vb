Imports LogicNP.CryptoLicensing
Imports System.ServiceModel
Imports System.Security.Cryptography
Imports RenleTro.Velvalin.Core
Imports RenleTro.Logger
Imports System.ServiceProcess
Imports RenleTro.Evermark.Core.EvermarkMetadata
Imports RenleTro.Evermark.Core.VaultContents
Imports RenleTro.Evermark.Core.VaultContainerMemberLabel
Imports RenleTro.Evermark.Core.ClientForm
Imports RenleTro.Evermark.Core.EvermarkLabel
Imports RenleTro.Evermark.Core.CoreService
Imports RenleTro.Evermark.Core.WoodTRACKVaultVideo
Imports System.Data.Common
Imports System.Data.SqlClient

Partial Public Class WoodTRACKCoreService
    Implements ICoreService


    ''' <summary>
    ''' Shared, so every service instance, whatever the WCF instancing mode, sees one list for the
    ''' whole process.
    ''' </summary>
    Private Shared ListOfSubscribers As New List(Of ICoreServiceEvents)

    ''' <summary>
    ''' Both statuses start from the same ("", False, "") values and are Shared across all service
    ''' instances.
    ''' </summary>
    Private Shared FirstServiceStatus As New ServiceStatus("", False, "")
    Private Shared SecondServiceStatus As New ServiceStatus("", False, "")

#Region "Server-Side Events"
    ''' <summary>
    ''' Passed as the second argument to the CryptoLicense constructor in InternalStationAuth,
    ''' together with the station's stored license key. The value must stay exactly as written for
    ''' that license to load.
    ''' </summary>
    Private Const LicenseKey As String = "AAACgACnPyWvx1p5O79vaQaIe0p4RKQYNd3lh1I3w8966qbcQBu30qi+EnWCnkh5m6NOPoGRU0CBNg37T0qPe9SNuCIMnDJb41qfdExxdOrU7C3bu09nq2bpki2nq2GP1PwLF1TJWrZ0+kg6vQUwTQkFhxjeMV5s02gNQUXg4AW1JhW/nCJWTVYB"

    ''' <summary>
    ''' A Client has been updated
    ''' </summary>
    Public Shared Event ClientStatusUpdate As ClientStatusUpdatedDelegate

    ''' <summary>
    ''' Raised just before each transaction begins in the insert methods, with the authenticated
    ''' station and a short text naming the operation.
    ''' </summary>
    Public Shared Event ClientTransactionReceived As ClientTransactionReceivedDelegate

    ''' <summary>
    ''' Shared event, so handlers attach to the class rather than to an instance.
    ''' InternalStationAuth and HandleClientConnectionChanged raise it.
    ''' </summary>
    Public Shared Event ClientConnectionChanged As ClientConnectionChangeDelegate

    ''' <summary>
    ''' State is changing from one state to another
    ''' </summary>
    Public Shared Event DBConnectionStateChange As ServiceStateChangedDelegate

#End Region

#Region "Validation Checks"

    ''' <summary>
    ''' Same 1901-01-01 floor that SaveProductionRun applies to open, close and timestamp values.
    ''' Unlike the other fields it is an instance field, not Shared.
    ''' </summary>
    Protected DefaultDate As DateTime = New DateTime(1901, 1, 1)


    ''' <summary>
    ''' RaiseEvent works only inside the declaring class. This Friend wrapper lets other code in the
    ''' assembly raise the Shared ClientConnectionChanged event.
    ''' </summary>
    Friend Shared Sub HandleClientConnectionChanged(Sender As StationMaster, Connected As Boolean)
        RaiseEvent ClientConnectionChanged(Sender, Connected)
    End Sub

#End Region

    ''' <summary>
    ''' OperationContext.Current is set only while a WCF operation is running, so this must be
    ''' called as a service operation on a contract that has a callback channel.
    ''' </summary>
    Public Sub Subscribe() Implements ICoreService.Subscribe
        AddCoreServiceEvents(OperationContext.Current.GetCallbackChannel(Of ICoreServiceEvents)())
    End Sub

    ''' <summary>
    ''' Takes the callback channel of the calling client in the same way as Subscribe, so it must
    ''' run inside a WCF call from that client.
    ''' </summary>
    Public Sub Unsubscribe() Implements ICoreService.Unsubscribe
        RemoveCoreServiceEvents(OperationContext.Current.GetCallbackChannel(Of ICoreServiceEvents)())
    End Sub

    ''' <summary>
    ''' Returns the application assembly version in major.minor.build.revision form.
    ''' </summary>
    Public Function GetVersion() As String Implements ICoreService.GetVersion
        Return My.Application.Info.Version.ToString()
    End Function

    ''' <summary>
    ''' Thin contract method. The work sits in the Shared InternalStationAuth so it can run without
    ''' a service instance.
    ''' </summary>
    Public Function AuthenticateStation(ActivationKey As String) As CoreAuthResponse Implements ICoreService.AuthenticateStation
        Return InternalStationAuth(ActivationKey)
    End Function

    ''' <summary>
    ''' Opens a new connection for each call and looks the station up by activation key. It checks
    ''' the station's license and, on success, issues a new auth token and stores it with the
    ''' station record. rtn starts as UnknownError, so any path that never clears it reports that
    ''' code.
    ''' </summary>
    Friend Shared Function InternalStationAuth(ActivationKey As String) As CoreAuthResponse
        Dim timer As Stopwatch = Stopwatch.StartNew()
        Dim ClientIP = GetClientAddress()

        Dim rtn As New CoreAuthResponse(ErrorCode.UnknownError, "")
        Using dbConn As New SqlClient.SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
            If OpenConnection(dbConn) Then

                Dim Station As StationMaster = GetStationByActivationKey(dbConn, ActivationKey)
                If Station.IsError Then
                    ' A missing station becomes StationNotAuthorized with a readable message. Any
                    ' other lookup error passes through with its own code and text.
                    If Station.ErrCode = ErrorCode.NO_STATION_BY_NAME Then
                        rtn.SetError(ErrorCode.StationNotAuthorized, "Cannot authenticate workstation.  Activation Key Not Found.")
                        AppLogger.LogMsg(LogLevel.Warning, "Authentication Failed: Workstation with IP {0} and Activaction Key ({1}) Not Found", ClientIP, ActivationKey)
                    Else
                        rtn.SetError(Station.ErrCode, Station.ErrMsg)
                    End If
                Else
                    ' An empty stored license key is rejected before CryptoLicense is built, so
                    ' the constructor never receives a blank key.
                    If String.IsNullOrEmpty(Station.LicenseKey) Then
                        rtn.SetError(ErrorCode.StationNotAuthorized, "Cannot authenticate workstation.  Activation Key Not Found.")
                    Else
                        Dim clsLicense As CryptoLicense = New CryptoLicense(Station.LicenseKey, WoodTRACKCoreService.LicenseKey)

                        ' Accepts when the supplied key equals the machine code from the license,
                        ' when the stored license key is "MASTERKEY", or when the stored
                        ' activation key is "DebugRun". Or does not short-circuit, so
                        ' MachineCodeAsString is evaluated in every case.
                        If ActivationKey = clsLicense.MachineCodeAsString Or Station.LicenseKey = "MASTERKEY" Or Station.ActivationKey = "DebugRun" Then
                            AppLogger.LogMsg(LogLevel.Debug, "AUTHENTICATE: IP Adress {0} with license key {1} and activation key {2} is authenticated.", ClientIP, ActivationKey, Station.LicenseKey)
                            rtn.ClearError()
                            ' Every successful call creates a new GUID. The insert methods later
                            ' pass this token to GetStationByToken to identify the station.
                            rtn.AuthToken = System.Guid.NewGuid.ToString()
                            rtn.StationType = Station.StationType

                            Station.AuthTimestamp = DateTime.Now
                            Station.IPAddress = ClientIP
                            Station.AuthToken = rtn.AuthToken

                            ' If saving the auth data fails, the response is an error, but
                            ' AuthToken has already been filled in.
                            If Not UpdateStationAuth(dbConn, Station) Then
                                rtn.SetError(ErrorCode.TXDBError, "")
                            End If
                        Else
                            AppLogger.LogMsg(LogLevel.Warning, "AUTHENTICATE: IP Adress {0} with license key {1} and activation key {2} cannot be authenticated.", ClientIP, ActivationKey, Station.LicenseKey)
                            rtn.SetError(ErrorCode.InvalidLicenseKey, "")
                        End If
                    End If
                    AppLogger.LogMsg(LogLevel.Debug, "Returning value for {1} is error: {0}", rtn.IsError.ToString(), Station.Name)
                    ' Raised whenever a station was found, whether or not it authenticated. It is
                    ' not raised when the lookup failed or the connection did not open.
                    RaiseEvent ClientConnectionChanged(Station, Not rtn.IsError)
                End If
            Else
                rtn.SetError(ErrorCode.TXDBError, "Cannot Open Database Connection")
            End If
        End Using

        timer.Stop()
        ' Runs on every path, failures included. The time covers opening the connection, the
        ' lookup and the update.
        AppLogger.LogMsg(LogLevel.Debug, "AUTHENTICATE: APISUCCESS IP Adress {0} with license key {1} is authenticated in {2}ms.", ClientIP, ActivationKey, timer.ElapsedMilliseconds.ToString())

        Return rtn
    End Function


#Region "Transaction Log"

    Public Function TicketLog_Insert(AuthToken As String, pTicketLog As VelvalinLabel) As CoreResponse Implements ICoreService.TicketLog_Insert
        Return InternalTicketLog_Insert(AuthToken, pTicketLog)
    End Function

    ''' <summary>
    ''' Inserts the label header in one transaction, then inserts each FGDetails entry in a
    ''' transaction of its own on the same connection. ok carries the outcome from the header into
    ''' the detail loop. When the token matches no station, rtn keeps its initial UnknownError.
    ''' </summary>
    Public Shared Function InternalTicketLog_Insert(AuthToken As String, pTicketLog As VelvalinLabel) As CoreResponse
        Dim timer As Stopwatch = Stopwatch.StartNew()
        Dim ClientIP = GetClientAddress()
        Dim rtn As New CoreResponse(ErrorCode.UnknownError, "")
        Dim StationAuth As StationMaster = Nothing
        Dim ok As Boolean = True

        Using dbConn As New SqlClient.SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())

            If OpenConnection(dbConn) Then
                StationAuth = GetStationByToken(dbConn, AuthToken)

                If Not StationAuth Is Nothing Then

                    If StationAuth.IsError Then
                        rtn.SetError(StationAuth.ErrCode, StationAuth.ErrMsg)
                    Else
                        Dim command As SqlClient.SqlCommand = dbConn.CreateCommand
                        Dim trans As SqlClient.SqlTransaction
                        RaiseEvent ClientTransactionReceived(StationAuth, "Running TicketLog Insert")
                        trans = dbConn.BeginTransaction("Running TicketLog Insert")
                        ' While a local transaction is pending on the connection, SqlCommand
                        ' refuses to execute unless the command carries that transaction. Each
                        ' command therefore gets the transaction assigned before use.
                        command.Transaction = trans

                        ' Cleared before the insert so that a False from it is the only thing that
                        ' turns the response into an error.
                        rtn.ClearError()
                        AppLogger.LogMsg(LogLevel.Debug, "Running TicketLog Insert for Client {0} - {1}")
                        ok = InsertNewVelvalinLabel(command, pTicketLog, rtn.ErrMsg)

                        If ok Then
                            Try
                                trans.Commit()
                                rtn.ClearError()
                            Catch ex As Exception
                                AppLogger.LogMsg(LogLevel.Warning, "TicketLog Insert - Commit Transaction Failed: {0}", ex.Message)
                                rtn.SetError(ErrorCode.TXDBError, ex.Message)
                                Try
                                    ' ok is set False before the rollback so the detail loop below
                                    ' is skipped when the header commit fails.
                                    ok = False
                                    trans.Rollback()
                                Catch ex2 As Exception
                                    AppLogger.LogMsg(LogLevel.Warning, "Transaction Rollback Failed: {0}", ex2.Message)
                                End Try
                                Exit Try
                            End Try
                        Else
                            ' Keeps the current ErrMsg text and sets the code to TXDBError.
                            rtn.SetError(ErrorCode.TXDBError, rtn.ErrMsg)
                            Try
                                trans.Rollback()
                            Catch ex As Exception
                                AppLogger.LogMsg(LogLevel.Warning, "Transaction Rollback Failed: {0}", ex.Message)
                            End Try
                        End If
                    End If
                End If
                ' Lines are inserted only after the header committed, the station is valid and
                ' FGDetails is not Nothing. An empty FGDetails leaves the header's cleared
                ' response as the result.
                If ok AndAlso Not StationAuth Is Nothing AndAlso Not StationAuth.IsError AndAlso Not pTicketLog.FGDetails Is Nothing Then
                    ' Each line commits on its own. A failing line does not undo the header or
                    ' lines committed before it.
                    For Each ticket In pTicketLog.FGDetails
                        Dim command As SqlClient.SqlCommand = dbConn.CreateCommand
                        Dim trans As SqlClient.SqlTransaction

                        RaiseEvent ClientTransactionReceived(StationAuth, "addTicketLogLineItem Transaction")

                        trans = dbConn.BeginTransaction("addTicketLogLineItem Transaction")
                        command.Transaction = trans

                        ' Cleared for every line, so after a full run the response shows success.
                        ' The Exit For below stops at the first failure.
                        rtn.ClearError()
                        AppLogger.LogMsg(LogLevel.Debug, "Running addTicketLogLineItem Insert for Client {0} - {1}")

                        ok = InsertNewFinishedGoodDetails(command, ticket, rtn.ErrMsg)

                        If ok Then
                            Try
                                trans.Commit()
                                rtn.ClearError()
                            Catch ex As Exception
                                AppLogger.LogMsg(LogLevel.Warning, "TicketLog Insert - Commit Transaction Failed: {0}", ex.Message)
                                rtn.SetError(ErrorCode.TXDBError, ex.Message)
                                Try
                                    ok = False
                                    trans.Rollback()
                                Catch ex2 As Exception
                                    AppLogger.LogMsg(LogLevel.Warning, "Transaction Rollback Failed: {0}", ex2.Message)
                                End Try
                            End Try
                        Else
                            rtn.SetError(ErrorCode.TXDBError, rtn.ErrMsg)
                            Try
                                trans.Rollback()
                            Catch ex As Exception
                                AppLogger.LogMsg(LogLevel.Warning, "Transaction Rollback Failed: {0}", ex.Message)
                            End Try
                        End If
                        ' The first line that fails ends the loop, so its error stays on the response.
                        If Not ok Then Exit For
                    Next
                End If
            Else
                ' Only reached when the connection fails to open. In that case no station lookup
                ' or event takes place.
                rtn.SetError(ErrorCode.TXDBError, "Cannot Open Database Connection")
            End If
        End Using

        timer.Stop()
        AppLogger.LogMsg(LogLevel.Debug, "TicketLog_Insert executed at {0} for {1} from {2} in {3}ms.", DateTime.Now.ToString(), AuthToken, ClientIP, timer.ElapsedMilliseconds.ToString())
        ' Stamped on every path, so clients get the server time even with an error response.
        rtn.CurrentTime = DateTime.Now
        Return rtn
    End Function

    Public Function TicketLogRecord_Insert(AuthToken As String, pTicketLog As VelvalinLabel) As CoreResponse Implements ICoreService.TicketLogRecord_Insert

        Return InternalTicketLogRecord_Insert(AuthToken, pTicketLog)
    End Function
    ''' <summary>
    ''' Same token check and single-transaction pattern as InternalTicketLog_Insert, but it calls
    ''' InsertNewEvermarkLabelForStation and handles no FGDetails lines. With no ok flag, a commit
    ''' failure only sets the error and attempts a rollback.
    ''' </summary>
    Public Shared Function InternalTicketLogRecord_Insert(AuthToken As String, pTicketLog As VelvalinLabel) As CoreResponse
        Dim timer As Stopwatch = Stopwatch.StartNew()
        Dim ClientIP = GetClientAddress()
        Dim rtn As New CoreResponse(ErrorCode.UnknownError, "")
        Dim StationAuth As StationMaster = Nothing

        Using dbConn As New SqlClient.SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())

            If OpenConnection(dbConn) Then
                StationAuth = GetStationByToken(dbConn, AuthToken)

                If Not StationAuth Is Nothing Then

                    If StationAuth.IsError Then
                        rtn.SetError(StationAuth.ErrCode, StationAuth.ErrMsg)
                    Else
                        Dim command As SqlClient.SqlCommand = dbConn.CreateCommand
                        Dim trans As SqlClient.SqlTransaction
                        RaiseEvent ClientTransactionReceived(StationAuth, "Running TicketLogRecord Insert")
                        trans = dbConn.BeginTransaction("Running TicketLogRecord Insert")
                        command.Transaction = trans

                        rtn.ClearError()
                        AppLogger.LogMsg(LogLevel.Debug, "Running TicketLogRecord Insert for Client {0} - {1}")
                        If InsertNewEvermarkLabelForStation(command, pTicketLog, rtn.ErrMsg) Then
                            Try
                                trans.Commit()
                                rtn.ClearError()
                            Catch ex As Exception
                                AppLogger.LogMsg(LogLevel.Warning, "TicketLogRecord Insert - Commit Transaction Failed: {0}", ex.Message)
                                rtn.SetError(ErrorCode.TXDBError, ex.Message)
                                Try
                                    trans.Rollback()
                                Catch ex2 As Exception
                                    AppLogger.LogMsg(LogLevel.Warning, "Transaction Rollback Failed: {0}", ex2.Message)
                                End Try
                            End Try
                        Else
                            rtn.SetError(ErrorCode.TXDBError, rtn.ErrMsg)
                            Try
                                trans.Rollback()
                            Catch ex As Exception
                                AppLogger.LogMsg(LogLevel.Warning, "Transaction Rollback Failed: {0}", ex.Message)
                            End Try
                        End If
                    End If
                End If

            Else
                rtn.SetError(ErrorCode.TXDBError, "Cannot Open Database Connection")
            End If
        End Using


        timer.Stop()
        AppLogger.LogMsg(LogLevel.Debug, "TicketLogRecord_Insert executed at {0} for {1} from {2} in {3}ms.", DateTime.Now.ToString(), AuthToken, ClientIP, timer.ElapsedMilliseconds.ToString())
        rtn.CurrentTime = DateTime.Now
        Return rtn
    End Function

    ''' <summary>
    ''' Contract method that hands straight to the Shared implementation, like the other operations.
    ''' </summary>
    Public Function TicketLog_GetByLabelNum(AuthToken As String, LabelNum As String) As CoreTicketLogResponse Implements ICoreService.TicketLog_GetByLabelNum
        Return InternalTicketLog_GetByLabelNum(AuthToken, LabelNum)
    End Function


#End Region

End Class
