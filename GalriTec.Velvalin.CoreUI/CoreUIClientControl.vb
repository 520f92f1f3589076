Imports System.ServiceModel
Imports RenleTro.Velvalin.Core
Imports RenleTro.Logger
Imports RenleTro.Threading

''' <summary>
''' Keeps one subscribed CoreUIClient connected to the core on a thread of its own. While
''' connected the service is polled with GetVersion; while not, a new client is tried at the same
''' interval. ConnectionStatusChanged is raised on that thread whenever the state changes.
''' </summary>
Public Class CoreUIClientControl
    Inherits ThreadManager

    ''' <summary>
    ''' isConnected is the new state; handlers that touch controls must marshal to the UI thread
    ''' themselves.
    ''' </summary>
    Public Delegate Sub ConnectionStatusChangedDelegate(sender As Object, isConnected As Boolean)
    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate

    ''' <summary>
    ''' The same interval paces both the polling while connected and the retries after a failure.
    ''' </summary>
    Private Const POLL_INTERVAL_MSECS As Integer = 3000

    Private ReadOnly mEndpointName As String
    ''' <summary>
    ''' The worker thread assigns and clears this; the public methods copy it into a local first, so
    ''' a DropClient between the check and the call cannot leave them calling on Nothing.
    ''' </summary>
    Private mClient As CoreUIClient
    ''' <summary>
    ''' Starts False, so the first successful pass raises ConnectionStatusChanged(True).
    ''' </summary>
    Private mIsConnected As Boolean

    Public Sub New(endpointName As String)
        mEndpointName = endpointName
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return "CoreUIClientControl"
        End Get
    End Property

    Protected Overrides Sub ThreadMain()
        ' WaitOne returns True once shutdown is signalled, which ends the loop; otherwise it waits
        ' 3000 ms, so the first attempt runs with no delay.
        Do
            Try
                ' mClient is set only after Subscribe succeeds, so a client whose subscription
                ' threw is never polled.
                If mClient Is Nothing Then
                    Dim client As New CoreUIClient(New InstanceContext(New CoreUICallbackHandler()), mEndpointName)
                    client.Subscribe()
                    mClient = client
                Else
                    mClient.GetVersion()
                End If
                ' SetConnected raises the event only on a change, so repeated successful polls
                ' stay silent.
                SetConnected(True)
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Debug, "{0}: core not reached: {1}", Name, ex.Message)
                ' Any failure, whether creating, subscribing or polling, discards the client, so
                ' the next pass builds a fresh one with a new callback handler.
                DropClient()
                SetConnected(False)
            End Try
        Loop Until ShutdownEvent.WaitOne(POLL_INTERVAL_MSECS)

        ' Unsubscribe failures are ignored, and the client is aborted either way.
        If mClient IsNot Nothing Then
            Try
                mClient.Unsubscribe()
            Catch ex As Exception
            End Try
            DropClient()
        End If
        ' Reset without raising the event, so subscribers get no final False at shutdown.
        mIsConnected = False
    End Sub

    Private Sub DropClient()
        ' mClient is cleared before Abort, so other threads stop picking up the client being torn
        ' down.
        Dim client = mClient
        mClient = Nothing
        If client IsNot Nothing Then client.Abort()
    End Sub

    Private Sub SetConnected(value As Boolean)
        If value <> mIsConnected Then
            mIsConnected = value
            RaiseEvent ConnectionStatusChanged(Me, value)
        End If
    End Sub

    Public Function UpdateStationList() As Boolean
        Try
            Dim client = mClient
            ' AndAlso skips the call when there is no client and returns False.
            Return client IsNot Nothing AndAlso client.UpdateStationList()
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Debug, "{0}: UpdateStationList failed: {1}", Name, ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>Every station the core tracks; an empty list when not connected.</summary>
    Public Function GetAllStations() As List(Of StationInfo)
        Try
            Dim client = mClient
            ' A Nothing reply from the core is also turned into an empty list, so callers never
            ' get Nothing.
            If client IsNot Nothing Then Return If(client.GetAllStations(), New List(Of StationInfo))
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Debug, "{0}: GetAllStations failed: {1}", Name, ex.Message)
        End Try
        Return New List(Of StationInfo)
    End Function

    ''' <summary>The databases' states; Nothing when not connected.</summary>
    Public Function GetServiceStatuses() As List(Of ServiceStatus)
        Try
            Dim client = mClient
            If client IsNot Nothing Then Return client.GetServiceStatuses()
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Debug, "{0}: GetServiceStatuses failed: {1}", Name, ex.Message)
        End Try
        ' Unlike GetAllStations, Nothing here covers both no client and a failed call, so callers
        ' must check for it.
        Return Nothing
    End Function
End Class
