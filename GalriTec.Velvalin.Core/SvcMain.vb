Option Explicit On
Option Strict On

Imports System
Imports System.ServiceProcess
Imports System.ServiceModel
Imports System.ServiceModel.Discovery
Imports RenleTro.Logger
Imports RenleTro.Threading

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class SvcMain
  Inherits System.ServiceProcess.ServiceBase

  ' The main entry point for the process
  <MTAThread()> _
  <System.Diagnostics.DebuggerNonUserCode()> _
  Shared Sub Main()
    ' ServiceBase.Run blocks for the life of the service. The service control manager calls
    ' OnStart and OnStop on this instance.
    ServiceBase.Run(New System.ServiceProcess.ServiceBase() {New SvcMain()})
  End Sub

  ' Constants

  Public Const EVENTLOGGER_SOURCE As String = "WoodTRACK.Velvalin"
  Public Const EVENTLOGGER_LOGNAME As String = "WoodTRACK"

  ' Protected Attributes

  Protected mSysMgr As SystemManager
  Protected mPurgeMgr As DBPurgeManager
  Protected mCoreHost As System.ServiceModel.ServiceHost    ' WoodTRACKCoreService
  Protected mCoreUIHost As System.ServiceModel.ServiceHost  ' WoodTRACKCoreUIService

  Private components As System.ComponentModel.IContainer

  Public Sub New()
    InitializeComponent()
  End Sub

  '*************************************************************************************************
  ' OnStart()
  '
  ' Purpose: Handles the OnStart event for the service
  '
  ' Parameters: args - Array of startup param strings
  '
  ' Returns: None
  '
  ' Modification history:
  '
  ' Date      Reason
  ' 12/04/15  Add startup traps
  '*************************************************************************************************
  Protected Overrides Sub OnStart(ByVal args() As String)

    ' Any startup failure is logged as an error and rethrown, so the service does not run without
    ' its hosts. Steps after the failing one are skipped.
    Try

      ' We start by initializing the logging for the application. 
      ' The AppLogger is used throughout the application. It is a thread-safe static class. 
      ' The logger is a singleton since it's thread safe by nature as a single instance with no 
      ' state modifiable after it's constructed and initialized. Add any number of Logger
      ' instances to it to get the logging you want

      AppLogger.LogMsgUncond(LogLevel.Info, "Starting...")

      ' Clear out any existing loggers
      AppLogger.Clear()

      ' Add a event logger for this app for the startup diagnostics
      AppLogger.Add(New WindowsEventLogLogger(LogLevel.Info, EVENTLOGGER_SOURCE, EVENTLOGGER_LOGNAME))

      ' Starting diag message
      AppLogger.LogMsgUncond(LogLevel.Info, "{0} v{1}", My.Application.Info.Title,
              My.Application.Info.Version.ToString())

      ' Startup the Wcf services
      mCoreHost = New System.ServiceModel.ServiceHost(GetType(WoodTRACKCoreService))
      ' Neither host is given base addresses here, so WCF takes each host's endpoints from the
      ' configuration entry for its service type.
      mCoreUIHost = New System.ServiceModel.ServiceHost(GetType(WoodTRACKCoreUIService))

      ' Supporting automatic discovery
      mCoreHost.Description.Behaviors.Add(New ServiceDiscoveryBehavior())
      ' Only the core host is made discoverable. The behaviour answers UDP multicast probes on the
      ' standard discovery endpoint, and the UI host is not advertised.
      ' (Added to the description: Mono's AddServiceEndpoint rejects the discovery contract.)
      mCoreHost.Description.Endpoints.Add(New UdpDiscoveryEndpoint())

      ' The station manager starts only after both hosts open. If either Open throws, mSysMgr is
      ' never created.
      mCoreHost.Open()
      mCoreUIHost.Open()

      ' Kickoff the system manager monitoring thread
      mSysMgr = New SystemManager
      mSysMgr.Start()

      ' Kickoff the database purge thread
      mPurgeMgr = New DBPurgeManager
      mPurgeMgr.Start()

    Catch ex As Exception
      ' Rethrown, so the service control manager reports the start as failed.
      AppLogger.LogMsgUncond(LogLevel.Error, "Service OnStart exec error. Msg={0}", ex.Message)
      Throw
    End Try

  End Sub

  '*************************************************************************************************
  ' OnStop()
  '
  ' Purpose: Handles the OnStop event for the service
  '
  ' Parameters: None
  '
  ' Returns: None
  '
  ' Modification history:
  '
  ' Date      Reason
  ' 05/31/15
  '*************************************************************************************************
  Protected Overrides Sub OnStop()

    ' ServiceBase.EventLog writes under the ServiceName source in the Application log, not through
    ' the AppLogger event log source.
    EventLog.WriteEntry("Service stopping", EventLogEntryType.Information)

    ' Shutdown the wcf endpoints; a host that is missing or not open is aborted, so the rest still
    ' shuts down
    If mCoreHost IsNot Nothing AndAlso mCoreHost.State = CommunicationState.Opened Then mCoreHost.Close() Else mCoreHost?.Abort()
    If mCoreUIHost IsNot Nothing AndAlso mCoreUIHost.State = CommunicationState.Opened Then mCoreUIHost.Close() Else mCoreUIHost?.Abort()

    ' Shutdown all the threads with a 5 second timeout
    ThreadManager.ShutdownThreads(5000, mSysMgr, mPurgeMgr)

  End Sub

  <Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    components = New System.ComponentModel.Container
    Me.ServiceName = "MyNewService"
  End Sub

  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      ' Managed components are released only on an explicit Dispose. The base class Dispose always
      ' runs because it sits in Finally.
      If (disposing AndAlso components IsNot Nothing) Then
        components.Dispose()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub
End Class
