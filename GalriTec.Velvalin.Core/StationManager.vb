Option Explicit On
Option Strict On

Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Timers
Imports RenleTro.Logger
Imports RenleTro.Threading
Imports RenleTro.Velvalin.Core

''' <summary>
''' Runs as a ThreadManager thread that owns the tracked station list. WCF callbacks and the timer
''' only look up stations or set a signal. List reloads and idle checks always run on this manager
''' thread.
''' </summary>
Public Class StationManager
  Inherits ThreadManager

  ' Constants

  Private Const CHECK_FOR_IDLE_STATION_MSECS As Integer = 45000 ' 45 seconds
  Private Const CHECK_FOR_IDLE_STATIONS_INTERVAL_MSECS As Integer = 50000 ' 50 seconds

  ' Events

  Public Event StationChanged As StationChangedDelegate

  ' Member variables

  Protected mShutdownInProgress As Boolean
  Protected mInitialized As Boolean
  ''' <summary>
  ''' This list instance is also the SyncLock object for every walk of the list.
  ''' </summary>
  Protected mStnInfoList As List(Of StationInfo)
  ''' <summary>
  ''' ManualResetEvent stays set until the manager thread resets it. Several Set calls made before
  ''' the thread wakes therefore collapse into a single reload.
  ''' </summary>
  Protected mUpdateStationList As ManualResetEvent
  Protected mCheckForIdleStationsEvent As ManualResetEvent
  Protected mCheckForIdleStationsTimer As System.Timers.Timer

  '*************************************************************************************************
  ' New()
  '
  ' Purpose: Instantiates a new instance of a StationManager object
  '
  ' Parameters: None
  '
  ' Returns: New object
  '
  ' Modification history:
  '
  ' Date      Reason
  ' 03/07/15  Original
  '*************************************************************************************************
  Public Sub New()

    MyBase.New()

    mInitialized = False
    mStnInfoList = New List(Of StationInfo)
    mUpdateStationList = New ManualResetEvent(False)
    mCheckForIdleStationsEvent = New ManualResetEvent(False)

  End Sub

  '*************************************************************************************************
  ' Name()
  '
  ' Purpose: Returns the name of the associated thread
  '
  ' Parameters: None
  '
  ' Returns: String
  '
  ' Modification history:
  '
  ' Date      Reason
  ' 03/07/15  Original
  '*************************************************************************************************
  Public Overrides ReadOnly Property Name() As String
    Get

      Return "Station Manager"

    End Get
  End Property

  '*************************************************************************************************
  ' IsInitialized()
  '
  ' Purpose: Returns status of initialization
  '
  ' Parameters: None
  '
  ' Returns: Boolean - True if initialized
  '
  ' Modification history:
  '
  ' Date      Reason
  ' 09/20/17  Original
  '*************************************************************************************************
  Public ReadOnly Property IsInitialized() As Boolean
    Get

      Return mInitialized

    End Get
  End Property

  '*************************************************************************************************
  ' GetStationList()
  '
  ' Purpose: Returns a thread safe copy of the list of station information
  '
  ' Parameters: None
  '
  ' Returns: List of StationInfo
  '
  ' Modification history:
  '
  ' Date      Reason
  ' 03/11/15  Original
  '*************************************************************************************************
  Public Function GetStationList() As List(Of StationInfo)

    Dim StnInfoList As New List(Of StationInfo)

    ' This is a new list holding the same StationInfo objects, copied under the list's lock.
    ' Callers can enumerate it while the tracked list changes, but changes to an entry are seen
    ' by both lists.
    SyncLock mStnInfoList
      StnInfoList.AddRange(mStnInfoList)
    End SyncLock

    Return StnInfoList

  End Function

  '*************************************************************************************************
  ' UpdateStationList()
  '
  ' Purpose: Triggers the re-reading of the station list to pick up and changes
  '
  ' Parameters: None
  '
  ' Returns: None
  '
  ' Modification history:
  '
  ' Date      Reason
  ' 09/23/15
  '*************************************************************************************************
  Public Sub UpdateStationList()

    ' This only signals. The reload runs later on the manager thread, so the call returns at once
    ' from any thread.
    mUpdateStationList.Set()

  End Sub

  '*************************************************************************************************
  ' ThreadMain()
  '
  ' Purpose: Provides the body of the thread
  '
  ' Parameters: None
  '
  ' Returns: None
  '
  ' Modification history:
  '
  ' Date      Reason
  ' 03/07/15  Original
  '*************************************************************************************************
  Protected Overrides Sub ThreadMain()

    Dim Shutdown As Boolean
    Dim WaitHandleList As WaitHandle()

    ' Attempt to initialize the manager

    Shutdown = False
    ' Initialization is retried about every 10 s until it succeeds. If shutdown is signalled
    ' meanwhile, the main loop is skipped but ShutdownManager still runs.
    Do While (Not mInitialized) And Not Shutdown
      mInitialized = InitManager()
      If Not mInitialized Then
        ' We failed to initialize, delay approx 10 seconds and try again
        If ShutdownEvent.WaitOne(10000, False) Then
          Shutdown = True
        End If
      End If
    Loop

    ' Setup wait structures

    WaitHandleList = New WaitHandle() {mUpdateStationList, mCheckForIdleStationsEvent, ShutdownEvent}

    Do While Not Shutdown

      ' Events are polled in priority order: list reload, then idle check, then shutdown. Each
      ' event is reset before its work starts, so a Set that arrives during the work causes
      ' another pass instead of being lost.
      If mUpdateStationList.WaitOne(0, False) Then

        ' Reset the wait handle
        mUpdateStationList.Reset()

        ' Update the status of all stations we're watching
        ResetAllStations()

      ElseIf mCheckForIdleStationsEvent.WaitOne(0, False) Then

        ' Reset the wait handle
        mCheckForIdleStationsEvent.Reset()

        ' Check for idle stations
        CheckForIdleStations()

      Else

        ' Shutdown is noticed only when no work event is pending. WaitAny has no timeout and
        ' blocks until one of the three handles is set, and then the loop polls again in the same
        ' order.
        If ShutdownEvent.WaitOne(0, False) Then
          Shutdown = True
          Exit Do
        End If

        ' Otherwise, wait for an update event
        WaitHandle.WaitAny(WaitHandleList)

      End If

    Loop

    ' Handle shutdown
    ShutdownManager()

  End Sub

  '*************************************************************************************************
  ' InitManager()
  '
  ' Purpose: Perform any manager initialization
  '
  ' Parameters: None
  '
  ' Returns: Boolean - True if successful, false if a failure
  '
  ' Modification history:
  '
  ' Date      Reason
  ' 03/07/15  Original
  '*************************************************************************************************
  Protected Function InitManager() As Boolean

    Dim Status As Boolean

    Status = False

    AppLogger.LogMsgUncond(LogLevel.Info, "Init StationManager")

    ' We need to get a list of defined stations and then track those that we know about
    If Not InitializeAllStations() Then 
      ' On failure the handlers and the idle timer are not hooked yet. ThreadMain then waits and
      ' calls this again, so nothing is hooked twice.
      Return Status
    End If

    ' Add handlers to receive station status information
    AddHandler WoodTRACKCoreService.ClientStatusUpdate, AddressOf StationManager_ClientStatusUpdate
    ' These are shared events on WoodTRACKCoreService and are raised on service call threads.
    ' ShutdownManager removes the same handlers, otherwise the shared events would keep this
    ' instance reachable.
    AddHandler WoodTRACKCoreService.ClientTransactionReceived, AddressOf StationManager_ClientTransactionReceived
    AddHandler WoodTRACKCoreService.ClientConnectionChanged, AddressOf StationManager_ClientConnectionChanged

    ' Monitor for idle stations. We call back to check for idle stations at regular intervals 
    ' to look for stations that might have gone quiet without the service noticing it
    mCheckForIdleStationsTimer = New System.Timers.Timer(15000)
    ' The timer fires every 15000 ms on a thread pool thread. Its handler only sets
    ' mCheckForIdleStationsEvent, so the idle check itself runs on the manager thread.
    mCheckForIdleStationsTimer.AutoReset = True
    mCheckForIdleStationsTimer.Enabled = True
    AddHandler mCheckForIdleStationsTimer.Elapsed, AddressOf mCheckForIdleStationsTimer_Elapsed

    Status = True

    Return Status

  End Function

  '*************************************************************************************************
  ' ShutdownManager()
  '
  ' Purpose: Shutdown the manager components
  '
  ' Parameters: None
  '
  ' Returns: None
  '
  ' Modification history:
  '
  ' Date      Reason
  ' 03/07/15  Original
  '*************************************************************************************************
  Protected Sub ShutdownManager()

    mShutdownInProgress = True

    ' Unhook the event handles for stations
    RemoveHandler WoodTRACKCoreService.ClientStatusUpdate, AddressOf StationManager_ClientStatusUpdate
    RemoveHandler WoodTRACKCoreService.ClientTransactionReceived, AddressOf StationManager_ClientTransactionReceived
    RemoveHandler WoodTRACKCoreService.ClientConnectionChanged, AddressOf StationManager_ClientConnectionChanged

    ' Stop the idle check; the timer exists only once initialization has succeeded
    If mCheckForIdleStationsTimer IsNot Nothing Then mCheckForIdleStationsTimer.Dispose()

    ' Close tcp connections
    CloseAllStations()

    ' Remove all stations
    RemoveAllStations()

    AppLogger.LogMsgUncond(LogLevel.Info, "Shutdown StationManager")

  End Sub

  '*************************************************************************************************
  ' InitializeAllStations()
  '
  ' Purpose: Gets a list of all known stations along with their base connection status
  '
  ' Parameters: None
  '
  ' Returns: Boolean - True if we were able to find at least one station in the def file
  '
  ' Modification history:
  '
  ' Date      Reason
  ' 03/07/15  Original
  '*************************************************************************************************
  Protected Function InitializeAllStations() As Boolean

    Dim Status As Boolean

    Try

      ' Initialize status flag
      Status = False

      ' Initialize the service
      Status = WoodTRACKCoreService.ExecuteMaintenanceQuery()
      ' The station list is read only after ExecuteMaintenanceQuery reports success. Otherwise Status stays
      ' False and initialization is retried.
      If Status Then

        ' Initialize the list
        Dim StnList As List(Of StationMaster) = Nothing
        WoodTRACKCoreService.LoadStationList(StnList)
        ' An empty station list counts as a failure, so the manager keeps retrying every 10 s
        ' until at least one station is defined.
        If StnList.Count > 0 Then

          mStnInfoList = New List(Of StationInfo)

          ' Create and initialize the station info class and check for a change to substatus
          For Each StnMaster In StnList

            Dim StnInfo As New StationInfo(StnMaster)
            mStnInfoList.Add(StnInfo)

            ' StationAdded is raised once per station, right after it enters the list.
            RaiseEvent StationChanged(StationEventType.StationAdded, StnInfo)

          Next

          Status = True

        Else

          Status = False

        End If

      End If

    Catch ex As Exception
      AppLogger.LogMsg(LogLevel.Error, "Exception Msg={0}", ex)
      Status = False
    End Try

    Return Status

  End Function

  '*************************************************************************************************
  ' ResetAllStations()
  '
  ' Purpose: Tries to reset the currently tracked stations to changes in the list
  '
  ' Parameters: None
  '
  ' Returns: None
  '
  ' Modification history:
  '
  ' Date      Reason
  ' 03/14/16
  '*************************************************************************************************
  Protected Sub ResetAllStations()

    Try

      ' The lock is held for the whole reload, including every StationChanged raise. Lookups from
      ' callback threads wait until the reload and its event handlers finish.
      SyncLock mStnInfoList

        ' Initialize the list
        Dim StnList As List(Of StationMaster) = Nothing
        WoodTRACKCoreService.LoadStationList(StnList)

        ' Since we create and initialize our station info class when StnService.exe reads the stations 
        ' definition file, if the user adds or removes stations from the file and that file is rewritten, 
        ' then our list of known stations will get out of date. We want to find both removed stations 
        ' and added stations and react to them accordingly. A reaction to a lost station is straightforward, 
        ' remove it from our known stations. Created stations will have their status update events start 
        ' coming out so we'll need to create a station info in our internal list in the same way we do at 
        ' application start

        ' First create a list of all stations that are no longer listed in the new list
        Dim StnListToRemove As New List(Of StationInfo)

        For Each StnInfo In mStnInfoList

          Dim StnIsPresent As Boolean = False

          ' See if the station name exists in the old station defs list
          For Each StnMaster In StnList

            ' Stations are matched by Name only. A station renamed in the definitions is seen as
            ' one removal plus one addition.
            If StnMaster.Name = StnInfo.StnMaster.Name Then
              ' When the definitions differ, only these five fields are copied into the stored
              ' master. The stored StationMaster object itself is kept.
              If StnMaster <> StnInfo.StnMaster Then
                ' Station info/status was changed. Copy the latest information 
                ' into the local station status structure
                StnInfo.StnMaster.IPAddress = StnMaster.IPAddress
                StnInfo.StnMaster.Description = StnMaster.Description
                StnInfo.StnMaster.AuthToken = StnMaster.AuthToken
                StnInfo.StnMaster.AuthTimestamp = StnMaster.AuthTimestamp
                StnInfo.StnMaster.LicenseKey = StnMaster.LicenseKey
                RaiseEvent StationChanged(StationEventType.StationUpdated, StnInfo)
              End If
              StnIsPresent = True
              Exit For
            End If

          Next

          ' Missing stations are collected first and removed in a second loop. Removing from
          ' mStnInfoList inside its own For Each would make the enumerator throw
          ' InvalidOperationException.
          If Not StnIsPresent Then StnListToRemove.Add(StnInfo)

        Next

        ' Now remove those stations no longer present
        For Each StnInfo In StnListToRemove
          mStnInfoList.Remove(StnInfo)
          RaiseEvent StationChanged(StationEventType.StationRemoved, StnInfo)
        Next

        ' Next, look for any new stations and add new status objects if we find some, copy the status from our other station
        ' status things when it was initially created more or less as that's all we have available
        For Each StnMaster In StnList
          ' New stations are looked up after the removals, again by name. If StnList holds the
          ' same name twice, the second copy finds the StationInfo just added for the first, so
          ' each name gets only one entry.
          Dim StnIsPresent As Boolean = False
          For Each StnInfo In mStnInfoList
            If StnMaster.Name = StnInfo.StnMaster.Name Then
              StnIsPresent = True
              Exit For
            End If
          Next
          If Not StnIsPresent Then
            Dim StnInfo As New StationInfo(StnMaster)
            mStnInfoList.Add(StnInfo)
            RaiseEvent StationChanged(StationEventType.StationAdded, StnInfo)
          End If
        Next

      End SyncLock

    Catch ex As Exception
      AppLogger.LogMsg(LogLevel.Error, "Exception Msg={0}", ex)
    End Try

  End Sub

  '*************************************************************************************************
  ' CloseAllStations()
  '
  ' Purpose: Closes down all tcp connections to stations
  '
  ' Parameters: None
  '
  ' Returns: None
  '
  ' Modification history:
  '
  ' Date      Reason
  ' 03/07/15  Original
  '*************************************************************************************************
  Protected Sub CloseAllStations()

    Try

      SyncLock mStnInfoList

        ' Log that they're removed first
        For Each StnInfo In mStnInfoList
          AppLogger.LogMsg(LogLevel.Info, "Close connection to {0}", StnInfo.StnMaster.Name)
        Next

        ' For now, don't close them when the shutdown occurs, just let that automatically happen.
        ' If we shutdown in the same like we startup, we are missing out on any events generated
        ' when the socket closes

      End SyncLock

    Catch ex As Exception
      AppLogger.LogMsg(LogLevel.Error, "Exception Msg={0}", ex)
    End Try

  End Sub

  '*************************************************************************************************
  ' RemoveAllStations()
  '
  ' Purpose: Removes all entries in the list
  '
  ' Parameters: None
  '
  ' Returns: None
  '
  ' Modification history:
  '
  ' Date      Reason
  ' 03/07/15  Original
  '*************************************************************************************************
  Protected Sub RemoveAllStations()

    SyncLock mStnInfoList
      ' Each entry is taken from the front. StationRemoved is raised while the entry is still in
      ' the list, and then it is removed.
      Do While mStnInfoList.Count > 0
        RaiseEvent StationChanged(StationEventType.StationRemoved, mStnInfoList(0))
        mStnInfoList.RemoveAt(0)
      Loop
    End SyncLock

  End Sub

  '*************************************************************************************************
  ' LookupStationByName()
  '
  ' Purpose: Finds the station with the given name
  '
  ' Parameters: Name - Name of station to look for
  '
  ' Returns: StationInfo object, nothing if not found
  '
  ' Modification history:
  '
  ' Date      Reason
  ' 03/07/15  Original
  '*************************************************************************************************
  Protected Function LookupStationByName(Name As String) As StationInfo

    Dim StnInfo As StationInfo

    Try

      SyncLock mStnInfoList
        For Each StnInfo In mStnInfoList
          ' The first station with a matching name wins. Returning from inside SyncLock releases
          ' the lock.
          If StnInfo.StnMaster.Name = Name Then
            Return StnInfo
          End If
        Next
      End SyncLock

    Catch ex As Exception
      AppLogger.LogMsg(LogLevel.Error, "Exception Msg={0}", ex)
    End Try

    ' Nothing means either no match or an exception that was already logged.
    Return Nothing

  End Function

  '*************************************************************************************************
  ' LookupStationByIPAddress()
  '
  ' Purpose: Finds the station with the given ip addres
  '
  ' Parameters: IPAdrs - IP address of station to look for
  '
  ' Returns: StationInfo object, nothing if not found
  '
  ' Modification history:
  '
  ' Date      Reason
  ' 04/15/17  Original
  '*************************************************************************************************
  Protected Function LookupStationByIPAddress(IPAdrs As String) As StationInfo

    Dim StnInfo As StationInfo

    Try

      Try
        IPAdrs = IPAddress.Parse(IPAdrs).ToString
      Catch ex As Exception
        IPAdrs = IPAddress.None.ToString
      End Try

      SyncLock mStnInfoList
        For Each StnInfo In mStnInfoList
          If StnInfo.StnMaster.IPAddress = IPAdrs Then
            Return StnInfo
          End If
        Next
      End SyncLock

    Catch ex As Exception
      AppLogger.LogMsg(LogLevel.Error, "Exception Msg={0}", ex)
    End Try

    Return Nothing

  End Function

  '*************************************************************************************************
  ' OnStationStatusEvent()
  '
  ' Purpose: Notifies the station list of changes in the associated underlying status
  '
  ' Parameters: StnStatusEvent - status event which was received for a station
  '
  ' Returns: None
  '
  ' Modification history:
  '
  ' Date      Reason
  ' 03/07/15  Original
  '*************************************************************************************************
  Protected Sub OnStationStatusEvent(ByVal StnStatusEvent As StationStatusEvent)

    If StnStatusEvent IsNot Nothing Then

      Try

        ' Find the station with the given name
        Dim StnInfo As StationInfo = LookupStationByName(StnStatusEvent.StnMaster.Name)
        ' Status events for names not in the list are ignored here.
        If StnInfo IsNot Nothing Then

          ' Record the status event in the station info object. We don't overwrite the master as 
          ' any data that is different needs to be updated via the database
          StnInfo.StnStatus = StnStatusEvent.NewStatus

          ' Add any details to the logger for the station
          LogStationStatusEvent(StnStatusEvent)

          ' Handle any special conditions

          If StnStatusEvent.IsEnabledChanged Or StnStatusEvent.IsRunningChanged Then

            ' The enable or running status was changed, notify observers
            RaiseEvent StationChanged(StationEventType.StationRunEnable, StnInfo)

          End If

          ' StationLoggedOn is raised for both directions of an online change. Observers read the
          ' current state from StnInfo.
          If StnStatusEvent.IsOnLineChanged Then

            ' The online state changed, notify observers
            RaiseEvent StationChanged(StationEventType.StationLoggedOn, StnInfo)

          End If

        End If

      Catch ex As Exception
        AppLogger.LogMsg(LogLevel.Error, "Exception Msg={0}", ex)
      End Try

    End If

  End Sub

  '*************************************************************************************************
  ' CheckForIdleStations()
  '
  ' Purpose: Checks for idle stations and disconnects and sends online events to those if we find some
  '
  ' Parameters: None
  '
  ' Returns: None
  '
  ' Modification history:
  '
  ' Date      Reason
  ' 04/14/17  Original
  '*************************************************************************************************
  Protected Sub CheckForIdleStations()

    Try

      ' This is the idle cutoff. For example, at 10:00:45 the cutoff is 10:00:00, and an online
      ' station whose last transaction was at or before then is marked offline. With the 15 s
      ' timer, detection happens roughly 45 to 60 s after the last transaction.
      Dim LastIdleCheck As DateTime = DateTime.Now.AddMilliseconds(-CHECK_FOR_IDLE_STATION_MSECS)

      SyncLock mStnInfoList
        For Each StnInfo In mStnInfoList
          If StnInfo.IsOnLine Then
            If StnInfo.LastTxTime.CompareTo(LastIdleCheck) <= 0 Then
              ' We found an online station whose last tx was more than the idle time ago, mark it offline
              WoodTRACKCoreService.MarkStationOffLine(StnInfo.StnMaster)
              ' The offline status is built on a copy. OnStationStatusUpdate compares the stored
              ' status with the new one, and changing StnStatus in place would leave no difference
              ' to report.
              Dim NewStnStatus As New StationStatus
              NewStnStatus.Copy(StnInfo.StnStatus)
              NewStnStatus.IsOnLine = False
              ' This runs while mStnInfoList is locked and goes on to LookupStationByName, which
              ' locks it again. SyncLock is re-entrant on the same thread, so it does not block.
              OnStationStatusUpdate(StnInfo, NewStnStatus)
            End If
          End If
        Next
      End SyncLock

    Catch ex As Exception
      AppLogger.LogMsg(LogLevel.Error, "Exception Msg={0}", ex)
    End Try

  End Sub

  '*************************************************************************************************
  ' LogStationStatusEvent()
  '
  ' Purpose: Logs station status events
  '
  ' Parameters: StnStatusEvent - status event to log
  '
  ' Returns: None
  '
  ' Modification history:
  '
  ' Date      Reason
  ' 03/20/15  Original
  '*************************************************************************************************
  Protected Sub LogStationStatusEvent(ByVal StnStatusEvent As StationStatusEvent)

    Dim MsgStr As String
    ' Each changed flag is logged on its own, so one event can write up to three lines.
    If StnStatusEvent.IsOnLineChanged Then
      If StnStatusEvent.NewStatus.IsOnLine Then
        MsgStr = String.Format("{0} is on-line", StnStatusEvent.StnMaster.Name)
      Else
        MsgStr = String.Format("{0} is off-line", StnStatusEvent.StnMaster.Name)
      End If
      AppLogger.LogMsg(LogLevel.Info, MsgStr)
    End If
    If StnStatusEvent.IsEnabledChanged Then
      If StnStatusEvent.NewStatus.IsEnabled Then
        MsgStr = String.Format("{0} is enabled", StnStatusEvent.StnMaster.Name)
      Else
        MsgStr = String.Format("{0} is disabled", StnStatusEvent.StnMaster.Name)
      End If
      AppLogger.LogMsg(LogLevel.Info, MsgStr)
    End If
    If StnStatusEvent.IsRunningChanged Then
      If StnStatusEvent.NewStatus.IsRunning Then
        MsgStr = String.Format("{0} is running", StnStatusEvent.StnMaster.Name)
      Else
        MsgStr = String.Format("{0} is not running", StnStatusEvent.StnMaster.Name)
      End If
      AppLogger.LogMsg(LogLevel.Info, MsgStr)
    End If

  End Sub

  '*************************************************************************************************
  ' OnStationStatusUpdate()
  '
  ' Purpose: Creates and signals a station status event if there was a change
  '
  ' Parameters: StnInfo - station info object whose status is updated
  '             NewStnStatus - new status for the station
  '
  ' Returns: None
  '
  ' Modification history:
  '
  ' Date      Reason
  ' 03/10/17  Original
  '*************************************************************************************************
  Protected Sub OnStationStatusUpdate(StnInfo As StationInfo, NewStnStatus As StationStatus)

    If NewStnStatus IsNot Nothing Then
      ' The event is built before Copy overwrites StnInfo.StnStatus.
      Dim StnStatusEvent = New StationStatusEvent(StnInfo.StnMaster, StnInfo.StnStatus, NewStnStatus)
      ' Copy the new status into the station info class
      StnInfo.StnStatus.Copy(NewStnStatus)
      ' If a state change occurred, then 
      If StnStatusEvent.AnyStateChanges() Then
        ' Observers and the log are notified only when at least one tracked flag differs.
        OnStationStatusEvent(StnStatusEvent)
      End If
    End If

  End Sub

  '*************************************************************************************************
  ' == EVENT == StationManager_ClientStatusUpdate()
  '
  ' Purpose: Adds the incoming client to the associated tracking information
  '
  ' Parameters: StnMaster - object identifying the client
  '             NewStnStatus - status object associated with the client
  '
  ' Returns: None
  '
  ' Modification history:
  '
  ' Date      Reason
  ' 03/07/15  Original
  '*************************************************************************************************
  Private Sub StationManager_ClientStatusUpdate(StnMaster As StationMaster, NewStnStatus As StationStatus)

    Dim StnInfo As StationInfo

    ' Take a quick look and see if the name even exists before we get too much further. I'm sure there's a more efficient way to 
    ' do this but this will suffice for now
    StnInfo = LookupStationByName(StnMaster.Name)

    ' Unknown names are not added here. The manager thread reloads the list, and this status
    ' update is dropped.
    If StnInfo IsNot Nothing Then

      ' The incoming master replaces the stored one whole, unlike the reload, which copies
      ' selected fields.
      StnInfo.StnMaster = StnMaster

      StnInfo.LogTransaction("LoggedOn")

      ' Any status update from a known station counts as being online, whatever flag it carried.
      ' The caller's status object is changed too.
      NewStnStatus.IsOnLine = True

      OnStationStatusUpdate(StnInfo, NewStnStatus)

    Else

      ' We need to do some more processing to basically figure out this is a client we're not watching. This 
      ' must be tightly integrated with the New Station in station manager which initiates the server thread 
      ' once it's been decided we should start watching things. The most tricky thing is to get the threading 
      ' synchronization without having to lock the entire thing during some callbacks which would lock us up

      mUpdateStationList.Set()

    End If

  End Sub

  '*************************************************************************************************
  ' == EVENT == StationManager_ClientTransactionReceived()
  '
  ' Purpose: Handles the receiving of a client transaction and matches it with an existing transaction
  '
  ' Parameters: StnMaster - station master object
  '             TxInfo - transaction text to log
  '
  ' Returns: None
  '
  ' Modification history:
  '
  ' Date      Reason
  ' 03/20/15  Original
  '*************************************************************************************************
  Private Sub StationManager_ClientTransactionReceived(StnMaster As StationMaster, TxInfo As String)

    Dim StnInfo As StationInfo

    ' Watch the status of all our clients and record the last time there was a status change in the transaction window

    StnInfo = LookupStationByName(StnMaster.Name)

    ' Transactions from unknown stations are dropped, and a list reload is requested instead.
    If StnInfo IsNot Nothing Then

      ' Add the tx details
      StnInfo.LogTransaction(TxInfo)

      StnInfo.StnMaster = StnMaster

    Else

      ' We need to do some more processing to basically figure out this is a client we're not watching. This 
      ' must be tightly integrated with the New Station in station manager which initiates the server thread 
      ' once it's been decided we should start watching things. The most tricky thing is to get the threading 
      ' synchronization without having to lock the entire thing during some callbacks which would lock us up

      mUpdateStationList.Set()

    End If

  End Sub

  '*************************************************************************************************
  ' == EVENT == StationManager_ClientConnectionChanged()
  '
  ' Purpose: Handles a change in the client connection state
  '
  ' Parameters: StnMaster - station master object
  '             IsConnected - True if the connection state is connected
  '
  ' Returns: None
  '
  ' Modification history:
  '
  ' Date      Reason
  ' 04/14/17  Original
  '*************************************************************************************************
  Private Sub StationManager_ClientConnectionChanged(StnMaster As StationMaster, IsConnected As Boolean)

    Dim StnInfo As StationInfo

    StnInfo = LookupStationByName(StnMaster.Name)

    If StnInfo IsNot Nothing Then

      StnInfo.StnMaster = StnMaster

      If IsConnected Then
        StnInfo.StationLoggedOn()
      Else
        StnInfo.StationLoggedOff()
      End If

      ' StationLoggedOn is raised for both connect and disconnect.
      RaiseEvent StationChanged(StationEventType.StationLoggedOn, StnInfo)

    Else

      ' An unknown station triggers a list reload on the manager thread.
      mUpdateStationList.Set()

    End If

  End Sub

  '*************************************************************************************************
  ' mCheckForIdleStationsTimer_Elapsed()
  '
  ' Purpose: Timing event to wakeup thread to check on station idle timeouts
  '
  ' Parameters: obj - instance of the timer triggering the event
  '             e - event arguments
  '
  ' Returns: None
  '
  ' Modification history:
  '
  ' Date      Reason
  ' 04/14/17  Original
  '*************************************************************************************************
  Private Sub mCheckForIdleStationsTimer_Elapsed(obj As Object, e As ElapsedEventArgs)

    ' This runs on a timer thread and only signals. The idle check runs on the manager thread.
    mCheckForIdleStationsEvent.Set()

  End Sub

  '*************************************************************************************************
  ' == EVENT == StationManager_StationUpdated()
  '
  ' Purpose: Handles an station which was updated either in status or configuration
  '
  ' Parameters: StnMaster - station master object which was updated
  '
  ' Returns: None
  '
  ' Modification history:
  '
  ' Date      Reason
  ' 05/31/16  Original
  '*************************************************************************************************
  Private Sub StationManager_StationUpdated(StnMaster As StationMaster)

    Dim StnInfo As StationInfo

    StnInfo = LookupStationByName(StnMaster.Name)

    If StnInfo IsNot Nothing Then

      ' The stored master is replaced before StationUpdated is raised, so observers see the new
      ' definition.
      StnInfo.StnMaster = StnMaster

      StnInfo.LogTransaction("Process Authentication Update for " + StnMaster.Name)

      RaiseEvent StationChanged(StationEventType.StationUpdated, StnInfo)

    Else

      mUpdateStationList.Set()

    End If

  End Sub

End Class
