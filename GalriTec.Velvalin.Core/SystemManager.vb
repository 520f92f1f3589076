' Runs the system's top-level manager on its own worker thread. ThreadMain initializes and then
' blocks on the inherited ShutdownEvent until shutdown is signalled, then tears down. InitManager
' subscribes to database connection changes and tests the connection. It then creates, starts and
' refreshes one shared StationManager and relays its station events through a shared event. Shared
' functions let callers read stations and database status from any thread, and they fall back to
' empty or False results until InitManager has created the station manager. Two shared
' ServiceStatus objects hold the last known database state; both the event handler and on-demand
' tests update them.
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports RenleTro.Velvalin.Core
Imports RenleTro.Logger
Imports RenleTro.Utility
Imports Westwind.Utilities

Public Class SystemManager : Inherits RenleTro.Threading.ThreadManager
    Protected Const WakeUpInterval_ms As Integer = 5000

    ''' <summary>
    ''' One station manager is shared by all instances. It stays Nothing until InitManager creates
    ''' it, which is why every shared accessor checks it first.
    ''' </summary>
    Protected Shared mStnMgr As StationManager
    Public Enum RunState
        Startup
        Idle
        Running
        Faulted
        Stopped
    End Enum

    Private fCurrentState As RunState = RunState.Startup
    Private fDesiredState As RunState = RunState.Startup
    Private fStateChangeRequest As StateChangeRequest = Nothing
    Private fEventError As EventError = Nothing
    Private fEventQueue As BlockingQueue(Of SysEvent)

    ''' <summary>
    ''' Both start closed with an empty message. DBConnectionStateChanged and GetDatabaseStatus keep
    ''' them current, keyed by service name.
    ''' </summary>
    Private Shared fWoodTRACKDbStatus As ServiceStatus = New ServiceStatus(Settings.ServiceNameGalriTecCore, False, "")
    Private Shared fCustomerDbStatus As ServiceStatus = New ServiceStatus(Settings.ServiceNameWCFDriver, False, "")

    Public Delegate Sub StateChangedDelegate(ByVal SysMgr As SystemManager, ByVal OldState As RunState, ByVal NewState As RunState)
    Public Event StateChanged As StateChangedDelegate

    ''' <summary>
    ''' Shared, so listeners need no SystemManager instance; every status reaching
    ''' DBConnectionStateChanged is forwarded here, whatever its service name.
    ''' </summary>
    Public Shared Event DatabaseConnectionStateChanged As ServiceStateChangedDelegate

    Public Shared Event StationChanged As StationChangedDelegate

    Public Overrides ReadOnly Property Name As String
        Get
            Return "SystemManager"
        End Get
    End Property

    Protected Overrides Sub ThreadMain()
        ' start us up by doing Init and then wait
        '  until we are told to shut down
        InitManager()

        ' The array holds only ShutdownEvent, so WaitAny returns only on shutdown, and the check
        ' at the top of the loop then exits.
        Dim WaitBuf() As Threading.WaitHandle = New Threading.WaitHandle() {ShutdownEvent}
        While True
            ' at top of loop; check to see if we are supposed to shutdown
            If ShutdownEvent.WaitOne(0, False) Then
                Exit While
            End If

            ' wait for something to trigger the WaitBuf 
            '  handles (shutdown)
            Threading.WaitHandle.WaitAny(WaitBuf)
        End While

        ' Teardown runs on this same worker thread, after the wait loop ends.
        ShutdownManager()
    End Sub

    ''' <summary>
    ''' Every exception is logged and swallowed, so the thread still waits for shutdown after a
    ''' partial init; mStnMgr may then be Nothing, which ShutdownManager and the shared functions
    ''' tolerate.
    ''' </summary>
    Protected Sub InitManager()
        Try
            AppLogger.LogMsgUncond(LogLevel.Debug, "SystemManager.InitManager: InitManager Starting Up.")

            'set event handlers for db state change
            AddHandler WoodTRACKCoreService.DatabaseConnectionStateChanged, AddressOf DBConnectionStateChanged

            'start wcf driver because we need it for initialization
            AppLogger.LogMsgUncond(LogLevel.Debug, "SystemManager.InitManager: Starting GalriTec.Velvalin.Core.")
            ' The handler is attached before this call, so any connection-state event raised
            ' during the test is caught; the Boolean result is not used here.
            WoodTRACKCoreService.TestConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())

            ' set up the station manager which will handle all readers
            mStnMgr = New StationManager ' start up the station manager in uninitialized 
            ' Subscribing before Start means station changes raised during startup are relayed
            ' too.
            AddHandler mStnMgr.StationChanged, AddressOf mStnMgr_StationChanged
            mStnMgr.Start()

            mStnMgr.UpdateStationList()

        Catch ex As Exception
            ' Logs both the short message and the full ToString, which includes the stack trace.
            AppLogger.LogMsgUncond(LogLevel.Err, "SystemManager.InitManager: Unhandled exception in InitManager. Exception: {0}", ex.Message & vbCrLf & "Full stack: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the incoming state into the shared object whose ServiceName matches. A status with
    ''' any other name updates neither object but is still forwarded.
    ''' </summary>
    Private Sub DBConnectionStateChanged(status As ServiceStatus)
        Select Case status.ServiceName
            Case Settings.ServiceNameGalriTecCore
                fWoodTRACKDbStatus.SetState(status.IsOpen, status.ErrMsg)
            Case Settings.ServiceNameWCFDriver
                fCustomerDbStatus.SetState(status.IsOpen, status.ErrMsg)
        End Select

        RaiseEvent DatabaseConnectionStateChanged(status)
    End Sub

    ''' <summary>
    ''' Returns an empty list rather than Nothing before initialization, so callers can enumerate
    ''' the result without a null check.
    ''' </summary>
    Public Shared Function GetAllStations() As List(Of StationInfo)
        If mStnMgr IsNot Nothing Then
            Return mStnMgr.GetStationList()
        End If
        Return New List(Of StationInfo)
    End Function

    ''' <summary>
    ''' False means the station manager does not exist yet; True only means a refresh was requested.
    ''' </summary>
    Public Shared Function UpdateStationList() As Boolean
        If mStnMgr Is Nothing Then
            Return False
        End If
        mStnMgr.UpdateStationList()
        Return True
    End Function

    ''' <summary>
    ''' Each entry is re-tested live, and IsOpen is set from the test result. State is changed only
    ''' when the test succeeds. The result is then written back with SetState and returned in a
    ''' fixed order: GalriTecCore first, then WCFDriver.
    ''' </summary>
    Public Shared Function GetDatabaseStatus() As List(Of ServiceStatus)
        Dim statusList As New List(Of ServiceStatus) From {fWoodTRACKDbStatus, fCustomerDbStatus}

        For Each status In statusList 'you have to get the status property from the service
            Select Case status.ServiceName
                Case Settings.ServiceNameGalriTecCore
                    ' Every query tests the connection, and its result becomes IsOpen.
                    status.IsOpen = WoodTRACKCoreService.TestConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
                    If status.IsOpen Then
                        status.state = ServiceStatus.ServiceState.Open
                    End If
                    fWoodTRACKDbStatus.SetState(status.IsOpen, status.ErrMsg)
                    Continue For
                Case Settings.ServiceNameWCFDriver
                    status.IsOpen = WoodTRACKCoreService.TestConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
                    If status.IsOpen Then
                        status.state = ServiceStatus.ServiceState.Open
                    End If
                    fCustomerDbStatus.SetState(status.IsOpen, status.ErrMsg)
                    Continue For
            End Select
        Next

        Return New List(Of ServiceStatus) From {fWoodTRACKDbStatus, fCustomerDbStatus}
    End Function

    ''' <summary>
    ''' Handlers are removed before Shutdown, so no changes are forwarded during teardown. There is
    ''' no station manager to stop when InitManager failed before creating it.
    ''' </summary>
    Protected Sub ShutdownManager()
        AppLogger.LogMsgUncond(LogLevel.Debug, "SystemManager.ShutdownManager: ShutdownManager Starting Shutdown.")
        RemoveHandler WoodTRACKCoreService.DatabaseConnectionStateChanged, AddressOf DBConnectionStateChanged
        If mStnMgr IsNot Nothing Then
            RemoveHandler mStnMgr.StationChanged, AddressOf mStnMgr_StationChanged
            mStnMgr.Shutdown()
            ' Waits, passing -1 as the timeout, after requesting Shutdown, so the station
            ' manager's stop is awaited before this thread finishes.
            mStnMgr.WaitForShutdown(-1)
        End If
    End Sub

    ''' <summary>
    ''' Re-raises each station manager event through the shared StationChanged event, so subscribers
    ''' need not hold the StationManager.
    ''' </summary>
    Public Sub mStnMgr_StationChanged(ByVal EventType As StationEventType, ByVal StnInfo As StationInfo)
        RaiseEvent StationChanged(EventType, StnInfo)
    End Sub

    ''' <summary>
    ''' Holds one desired RunState that cannot change after construction; ToString yields the enum
    ''' name, for example "Running".
    ''' </summary>
    Private Class StateChangeRequest
        Private fDesiredState As RunState

        Public Sub New(ByVal DesiredState As RunState)
            fDesiredState = DesiredState
        End Sub

        Public ReadOnly Property DesiredState As RunState
            Get
                Return fDesiredState
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return fDesiredState.ToString()
        End Function
    End Class

    Private Class EventError
        Private fErrMsg As String

        Public Sub New(ByVal ErrMsg As String, ByVal ParamArray Params() As Object)
            ' The message is formatted once at construction. For example, ("Reader {0} failed",
            ' "R1") gives "Reader R1 failed". A template with stray braces makes String.Format
            ' throw here.
            fErrMsg = String.Format(ErrMsg, Params)
        End Sub

        Public ReadOnly Property ErrMsg As String
            Get
                Return fErrMsg
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return fErrMsg
        End Function
    End Class

#Region "System.Event Related Stuff"
    ''' <summary>
    ''' The comments on the members say what Data carries for those codes; the others have no
    ''' payload noted.
    ''' </summary>
    Protected Enum SysEventCode
        Initialize
        ReInitialize
        ReaderStartupTimerExpired
        StationLogOn            ' Data is station name
        StationLogOff           ' Data is station name
        StartLoad               ' Data is station name
        StopLoad                ' Data is station name
        ItemScanned             ' Data is VelvalinEntry Info
        TagObserved
        SensorChange
        AntennaAlert
        StopSystem
        StationManagerInitialized
        RFIDStatusChanged
        RFIDConnectionChanged
        DigitalIOConnectionChanged
        HostStatusChanged       ' Data is new RDWStatus object
        HostIPAddressChanged    ' Data is new IP Address
        NetworkSettingsChanged
        ReaderSettingsChanged
        ResetFault
    End Enum

    ''' <summary>
    ''' Pairs a SysEventCode with an optional payload, and both are fixed at construction.
    ''' </summary>
    Protected Class SysEvent
        Private fEventCode As SysEventCode
        Private fData As Object

        Public ReadOnly Property EventCode As SysEventCode
            Get
                Return fEventCode
            End Get
        End Property

        Public ReadOnly Property Data As Object
            Get
                Return fData
            End Get
        End Property

        Public Sub New(ByVal EventCode As SysEventCode, ByVal Data As Object)
            fEventCode = EventCode
            fData = Data
        End Sub

        Public Overrides Function ToString() As String
            If fData Is Nothing Then
                Return fEventCode.ToString
            End If

            ' For example, StationLogOn with Data "Dock1" gives "StationLogOn Event; Dock1 - set";
            ' with Data Nothing, only "StationLogOn" is returned.
            Return fEventCode.ToString & " Event; " & fData & " - set"
        End Function
    End Class

#End Region
End Class
