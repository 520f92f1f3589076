' Handles station records in the KDM_MODU_MASTER table, tracks whether the two configured
' databases can be opened, and keeps the lists of WCF callback subscribers. Every data method
' opens its own SqlConnection through OpenConnection, which also updates the shared ServiceStatus
' objects and raises DatabaseConnectionStateChanged only when a database flips between open and
' closed. WoodTRACKCoreUIService exposes these operations to UI clients. It also pushes station
' and database-state events from SystemManager to every subscribed callback. A callback that
' throws is collected during the broadcast and taken out of the list after the loop.
Imports System.ServiceModel
Imports System.ServiceModel.Channels

Imports RenleTro.Data

Imports RenleTro.Velvalin.Core

Imports RenleTro.Logger
Imports System.ServiceProcess
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports System.ComponentModel

Partial Public Class WoodTRACKCoreService
  Implements ICoreService

#Region " service events "

  Public Delegate Sub ClientConnectionChangeDelegate(ByVal StnMaster As StationMaster, ByVal IsLoggedOn As Boolean)

  Public Delegate Sub ClientStatusUpdatedDelegate(ByVal StnMaster As StationMaster, ByVal StnStatus As StationStatus)

  Public Delegate Sub ClientTransactionReceivedDelegate(ByVal StnMaster As StationMaster, ByVal TransactionType As String)

  ''' <summary>
  ''' Raised by UpdateServiceStatus only when a status's IsOpen value actually changes, not on every
  ''' connection attempt.
  ''' </summary>
  Public Shared Event DatabaseConnectionStateChanged As ServiceStateChangedDelegate

#End Region


  ''' <summary>
  ''' Shared by all service instances; every read or change of it is done under SyncLock on the list
  ''' itself.
  ''' </summary>
  Private Shared mCoreServiceEvents As New List(Of ICoreServiceEvents)

  ''' <summary>
  ''' Starts as not open, so the first successful open of this catalog counts as a change and raises
  ''' DatabaseConnectionStateChanged.
  ''' </summary>
  Private Shared mWoodTRACKDbStatus As New ServiceStatus(Settings.ServiceNameGalriTecCore, False, "")

  Private Shared mCustomerDbStatus As New ServiceStatus(Settings.ServiceNameWCFDriver, False, "")

  Private Const CSSTR_UNHANDLED As String = "The request was not handled."
  Private Const CSSTR_AUTHUSER As String = "The station's authentication token is not valid."
  Private Const CSSTR_DBCONNFAILED As String = "Unable to open a connection to the data store."

  ''' <summary>The name of the calling method, for the timing logs.</summary>
  Friend Shared Function GetMethodName(<Runtime.CompilerServices.CallerMemberName> Optional name As String = "") As String
    Return name
  End Function


  ''' <summary>
  ''' Returns True once the count command runs without an exception; the count itself is never read.
  ''' Any exception, including one while building the connection, is logged as Fatal and gives
  ''' False.
  ''' </summary>
  Friend Shared Function ExecuteMaintenanceQuery() As Boolean
    Dim result As Boolean = False
    Try
      Using conn As New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
        If OpenConnection(conn) Then
          Using cmd As New SqlCommand("SELECT COUNT(*) FROM [KDM_MODU_MASTER]", conn)
            cmd.ExecuteNonQuery()
            result = True
          End Using
        End If
        If conn.State = ConnectionState.Open Then
          conn.Close()
        End If
      End Using
    Catch ex As Exception
      AppLogger.LogMsg(LogLevel.Fatal, "Maintenance query failed: {0}", ex)
      result = False
    End Try
    Return result
  End Function

  ''' <summary>
  ''' Success means the whole read finished. If reading fails part way, stations keeps the rows read
  ''' so far while the result is False. stations is always replaced by a new list, so callers never
  ''' get Nothing back from here.
  ''' </summary>
  Friend Shared Function LoadStationList(ByRef stations As List(Of StationMaster)) As Boolean
    Dim result As Boolean = False
    stations = New List(Of StationMaster)
    Using conn As New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
      If OpenConnection(conn) Then
        Try
          Using cmd As New SqlCommand("SELECT [KDM_STATION], [KDM_LOC_TYPE], [KDM_DESC], [KDM_CR_DATE], [KDM_AKEY], [KDM_IPADDR], [KDM_AUTH_TOKEN], [KDM_TIMESTAMP], [KDM_LKEY] FROM [KDM_MODU_MASTER] ORDER BY [KDM_STATION]", conn)
            Using reader As SqlDataReader = cmd.ExecuteReader()
              While reader.Read()
                Dim stn As New StationMaster
                stn.Name = SqlConnectionManager.GetStringValue(reader("KDM_STATION"), Nothing, False)
                stn.StationType = SqlConnectionManager.GetStringValue(reader("KDM_LOC_TYPE"), Nothing, False)
                stn.Description = SqlConnectionManager.GetStringValue(reader("KDM_DESC"), Nothing, False)
                stn.CreationDate = SqlConnectionManager.GetDateValue(reader("KDM_CR_DATE"), DateTime.MinValue)
                stn.ActivationKey = SqlConnectionManager.GetStringValue(reader("KDM_AKEY"), Nothing, False)
                stn.IPAddress = SqlConnectionManager.GetStringValue(reader("KDM_IPADDR"), Nothing, False)
                stn.AuthToken = SqlConnectionManager.GetStringValue(reader("KDM_AUTH_TOKEN"), Nothing, True)
                stn.AuthTimestamp = SqlConnectionManager.GetDateValue(reader("KDM_TIMESTAMP"), DateTime.MinValue)
                stn.LicenseKey = SqlConnectionManager.GetStringValue(reader("KDM_LKEY"), Nothing, False)
                stations.Add(stn)
              End While
              result = True
            End Using
          End Using
        Catch ex As Exception
          result = False
          AppLogger.LogMsg(LogLevel.Error, "Loading the station list failed: {0}", ex.Message)
        End Try
      End If
      ' Logged after a failed open or read as well, so "0 stations loaded" can mean either an
      ' empty table or a failure.
      AppLogger.LogMsg(LogLevel.Debug, "{0} stations loaded", stations.Count.ToString)
      If conn.State = ConnectionState.Open Then
        conn.Close()
      End If
    End Using
    Return result
  End Function

  ''' <summary>
  ''' Only stations that already exist are matched, by name, and the station name itself is never
  ''' changed. The creation date, IP address and auth columns are left alone.
  ''' </summary>
  Friend Shared Function UpdateStationMaster(ByVal stn As StationMaster) As Boolean
    Dim result As Boolean = False
    Using conn As New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
      If OpenConnection(conn) Then
        Try
          Using cmd As SqlCommand = conn.CreateCommand()
            cmd.CommandText = "UPDATE [KDM_MODU_MASTER] SET [KDM_LOC_TYPE]=@Type, [KDM_DESC]=@Description, [KDM_AKEY]=@Key, [KDM_LKEY]=@LicenseKey WHERE [KDM_STATION]=@Station"
            cmd.Parameters.AddWithValue("@Type", stn.StationType)
            cmd.Parameters.AddWithValue("@Description", stn.Description)
            cmd.Parameters.AddWithValue("@Key", stn.ActivationKey)
            cmd.Parameters.AddWithValue("@LicenseKey", stn.LicenseKey)
            cmd.Parameters.AddWithValue("@Station", stn.Name)
            ' Exactly one affected row counts as success. For example, a name that is not in the
            ' table updates 0 rows and returns False.
            result = cmd.ExecuteNonQuery() = 1
          End Using
        Catch ex As Exception
          result = False
          AppLogger.LogMsg(LogLevel.Error, "Updating a station failed: {0}", ex.Message)
        End Try
      End If
      If conn.State = ConnectionState.Open Then
        conn.Close()
      End If
    End Using
    Return result
  End Function

  ''' <summary>
  ''' Returning from inside the Using blocks still disposes both the command and the connection. The
  ''' closing code below runs only when the open or the insert fails.
  ''' </summary>
  Friend Shared Function InsertStationMaster(ByVal stn As StationMaster) As Boolean
    Using conn As New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
      If OpenConnection(conn) Then
        Try
          Using cmd As New SqlCommand("INSERT INTO [KDM_MODU_MASTER] ([KDM_STATION], [KDM_LOC_TYPE], [KDM_DESC], [KDM_CR_DATE], [KDM_AKEY], [KDM_LKEY]) VALUES (@Station, @Type, @Description, @CrDate, @Key, @LicenseKey)", conn)
            cmd.Parameters.AddWithValue("@Station", stn.Name)
            cmd.Parameters.AddWithValue("@Type", stn.StationType)
            cmd.Parameters.AddWithValue("@Description", stn.Description)
            ' The creation date comes from the service's local clock, not from stn. The IP
            ' address, auth token and timestamp columns are not written, so they are left to the
            ' table's defaults.
            cmd.Parameters.AddWithValue("@CrDate", DateTime.Now)
            cmd.Parameters.AddWithValue("@Key", stn.ActivationKey)
            cmd.Parameters.AddWithValue("@LicenseKey", stn.LicenseKey)
            Return cmd.ExecuteNonQuery() = 1
          End Using
        Catch ex As Exception
          AppLogger.LogMsg(LogLevel.Error, "Adding a station failed: {0}", ex.Message)
        End Try
      End If
      If conn.State = ConnectionState.Open Then
        conn.Close()
      End If
    End Using
    Return False
  End Function

  ''' <summary>
  ''' True only when exactly one row with this station name was deleted; a missing name gives False
  ''' with no log entry.
  ''' </summary>
  Friend Shared Function DeleteStationMaster(ByVal stationName As String) As Boolean
    Using conn As New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
      If OpenConnection(conn) Then
        Try
          Using cmd As New SqlCommand("DELETE FROM [KDM_MODU_MASTER] WHERE [KDM_STATION]=@Station", conn)
            cmd.Parameters.Add(New SqlParameter("@Station", stationName))
            Return cmd.ExecuteNonQuery() = 1
          End Using
        Catch ex As Exception
          AppLogger.LogMsg(LogLevel.Error, "Deleting a station failed: {0}", ex.Message)
        End Try
      End If
      If conn.State = ConnectionState.Open Then
        conn.Close()
      End If
    End Using
    Return False
  End Function

  ''' <summary>
  ''' Only the Open call is guarded. A connection string that SqlConnection or
  ''' SqlConnectionStringBuilder cannot parse throws out of this method.
  ''' </summary>
  Friend Shared Function TestConnection(ByVal connectionString As String) As Boolean
    Dim result As Boolean = False
    Using conn As New SqlConnection(connectionString)
      result = OpenConnection(conn)
      conn.Close()
    End Using
    Dim logBuilder As New SqlConnectionStringBuilder(connectionString)
    ' The password key is dropped from a copy of the string before logging, so the debug log does
    ' not carry the credential.
    logBuilder.Remove("Password")
    AppLogger.LogMsg(LogLevel.Debug, "Connection test of {0}: {1}", logBuilder.ConnectionString, result.ToString)
    Return result
  End Function

  ''' <summary>
  ''' The debug line shows the state before this call's update. For example, with IsOpen False and
  ''' isOpen True, it logs False, then sets True and raises the event once. A second call with True
  ''' logs True and raises nothing. ErrMsg is overwritten on every call, including with an empty
  ''' string after a success.
  ''' </summary>
  Private Shared Sub UpdateServiceStatus(ByVal status As ServiceStatus, ByVal isOpen As Boolean, ByVal errMsg As String)
    status.ErrMsg = errMsg
    AppLogger.LogMsg(LogLevel.Debug, "{0} [ {1} ] IsOpen=[ {2} ]", status.ServiceName, status.state.ToString, status.IsOpen.ToString)
    If status.IsOpen <> isOpen Then
      status.IsOpen = isOpen
      RaiseEvent DatabaseConnectionStateChanged(status)
    End If
  End Sub

  ''' <summary>
  ''' Never throws for a failed open. The failure is logged, errMsg receives the exception message
  ''' and False is returned. On success, errMsg keeps whatever the caller passed in, which is empty
  ''' by default.
  ''' </summary>
  Friend Shared Function OpenConnection(ByVal conn As SqlConnection, Optional ByRef errMsg As String = "") As Boolean
    Dim result As Boolean = False
    Try
      conn.Open()
      result = conn.State = ConnectionState.Open
    Catch ex As Exception
      result = False
      errMsg = ex.Message
      AppLogger.LogMsg(LogLevel.Error, "Opening the database failed: {0}", ex.Message)
    End Try
    ' The status is chosen by the catalog name the connection targets. A connection to any other
    ' catalog updates no status and raises no event.
    Select Case conn.Database
      Case App.Configuration.SQLWoodTRACKInitialCatalog
        UpdateServiceStatus(mWoodTRACKDbStatus, result, errMsg)
      Case App.Configuration.SQLCustomerInitialCatalog
        UpdateServiceStatus(mCustomerDbStatus, result, errMsg)
    End Select
    Return result
  End Function

  Friend Shared Function GetClientAddress() As String
    ' Only valid inside a WCF operation call; outside one OperationContext.Current is Nothing.
    ' Mono's net.tcp transport adds no RemoteEndpointMessageProperty: there the address is empty.
    Dim remote = TryCast(OperationContext.Current.IncomingMessageProperties(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty)
    Return If(remote Is Nothing, String.Empty, remote.Address)
  End Function

  ''' <summary>
  ''' No null check and no duplicate check, so a session that subscribes twice is listed twice.
  ''' </summary>
  Private Sub AddCoreServiceEvents(ByVal coreserviceevent As ICoreServiceEvents)
    SyncLock mCoreServiceEvents
      mCoreServiceEvents.Add(coreserviceevent)
    End SyncLock
  End Sub

  ''' <summary>
  ''' Any exception, for example an entry that is not an IContextChannel, ends the search silently
  ''' and removes nothing. Only the first matching entry is removed.
  ''' </summary>
  Private Shared Sub RemoveCoreServiceEvents(ByVal coreserviceevent As ICoreServiceEvents)
    SyncLock mCoreServiceEvents
      Try
        ' Mono hands out a new callback proxy on every call, and such a proxy never Equals another:
        ' the entry to drop is the same proxy or one of the same session.
        Dim i = mCoreServiceEvents.FindIndex(Function(e) e Is coreserviceevent OrElse DirectCast(e, IContextChannel).SessionId = DirectCast(coreserviceevent, IContextChannel).SessionId)
        If i >= 0 Then mCoreServiceEvents.RemoveAt(i)
      Catch ex As Exception
      End Try
    End SyncLock
  End Sub

  ''' <summary>
  ''' Called with entries gathered outside the list. Each entry is removed on its own, so one
  ''' failure does not stop the rest, and the caller's list is emptied afterwards.
  ''' </summary>
  Private Shared Sub RemoveEvents(ByVal events As List(Of ICoreServiceEvents))
    If events.Count > 0 Then
      For Each coreserviceevent In events
        Try
          RemoveCoreServiceEvents(coreserviceevent)
        Catch ex As Exception
        End Try
      Next
      events.Clear()
    End If
  End Sub

End Class

''' <summary>
''' The WCF surface used by UI clients. Station and table operations are handed on to
''' WoodTRACKCoreService or SystemManager, and UI callback subscriptions are kept in a shared list.
''' </summary>
Public Class WoodTRACKCoreUIService
  Implements ICoreUIService


  ''' <summary>
  ''' Guarded by SyncLock on itself, like the core service's list. The broadcasts below and
  ''' Subscribe/Unsubscribe all take this lock.
  ''' </summary>
  Private Shared mCoreUIServiceEvents As New List(Of ICoreUIServiceEvents)

  ''' <summary>
  ''' Runs once, the first time this class is used, so the SystemManager handlers are attached once,
  ''' however many service instances WCF creates.
  ''' </summary>
  Shared Sub New()
    AddHandler SystemManager.StationChanged, AddressOf OnStationChanged
    AddHandler SystemManager.DatabaseConnectionStateChanged, AddressOf OnServiceStateChanged
  End Sub


  ''' <summary>
  ''' Each callback is called while the lock is held. Failed ones are only collected here, because
  ''' removing from the list inside For Each would make the enumeration throw. They are removed by
  ''' RemoveEvents after the lock is released.
  ''' </summary>
  Private Shared Sub OnStationChanged(eventtype As StationEventType, info As StationInfo)

    Dim events As New List(Of ICoreUIServiceEvents)
    SyncLock mCoreUIServiceEvents
      For Each coreuiserviceevent In mCoreUIServiceEvents
        Try
          coreuiserviceevent.StationChanged(eventtype, info)
        Catch ex As CommunicationException
          events.Add(coreuiserviceevent)
          AppLogger.LogMsg(LogLevel.Debug, "Error communicating with UI.  Removing from active list. : " & ex.Message & ex.StackTrace)
        Catch ex As Exception
          events.Add(coreuiserviceevent)
          AppLogger.LogMsg(LogLevel.Error, "Error communicating with UI.  Removing from active list. : {0}", ex.ToString)
        End Try
      Next
    End SyncLock
    RemoveEvents(events)
  End Sub

  ''' <summary>
  ''' A failed callback is dropped after one failure, whether or not it was a communication error,
  ''' so a UI must subscribe again to get further events.
  ''' </summary>
  Private Shared Sub OnServiceStateChanged(statechangedevent As ServiceStatus)

    Dim events As New List(Of ICoreUIServiceEvents)
    SyncLock mCoreUIServiceEvents
      For Each coreuiserviceevent In mCoreUIServiceEvents
        ' Logged once per subscriber inside the loop; with no subscribers nothing is logged at
        ' all.
        AppLogger.LogMsg(LogLevel.Debug, "OnServiceStateChanged - {0} [ {1} ] IsOpen=[ {2} ]", statechangedevent.ServiceName, statechangedevent.state.ToString, statechangedevent.IsOpen.ToString)
        Try
          coreuiserviceevent.ServiceStateChanged(statechangedevent)
        Catch ex As CommunicationException
          events.Add(coreuiserviceevent)
          AppLogger.LogMsg(LogLevel.Debug, "Removing CoreEvent from active list {0}{1}", ex.Message, ex.StackTrace)
        Catch ex As Exception
          events.Add(coreuiserviceevent)
          AppLogger.LogMsg(LogLevel.Error, "Error communicating with UI.  Removing from active list. : {0}", ex.ToString)
        End Try
      Next
    End SyncLock
    RemoveEvents(events)
  End Sub

  Public Function GetVersion() As String Implements ICoreUIService.GetVersion
    ' The version of the application assembly hosting this service, not of the client.
    Return My.Application.Info.Version.ToString
  End Function

  Public Sub Subscribe() Implements ICoreUIService.Subscribe
    ' Must be called within a WCF operation on a duplex contract, since the callback channel comes
    ' from OperationContext.Current.
    AddCoreUIServiceEvents(OperationContext.Current.GetCallbackChannel(Of ICoreUIServiceEvents)())
  End Sub

  Public Sub Unsubscribe() Implements ICoreUIService.Unsubscribe
    ' Only the first matching entry is dropped.
    RemoveCoreUIServiceEvents(OperationContext.Current.GetCallbackChannel(Of ICoreUIServiceEvents)())
  End Sub

  Public Function GetAllStations() As List(Of StationInfo) Implements ICoreUIService.GetAllStations
    Return SystemManager.GetAllStations()
  End Function

  Public Function UpdateStationList() As Boolean Implements ICoreUIService.UpdateStationList
    Return SystemManager.UpdateStationList()
  End Function

  Public Function GetServiceStatuses() As List(Of ServiceStatus) Implements ICoreUIService.GetServiceStatuses
    Return SystemManager.GetDatabaseStatus()
  End Function

  ''' <summary>
  ''' Turns LoadStationList's failure into Nothing, so the client can tell a failed read from an
  ''' empty table. A partial list read before an error is never returned.
  ''' </summary>
  Public Function GetStationList() As List(Of StationMaster) Implements ICoreUIService.GetStationList
    Dim stations As List(Of StationMaster) = Nothing
    If Not WoodTRACKCoreService.LoadStationList(stations) Then
      stations = Nothing
    End If
    Return stations
  End Function

  Public Function InsertStation(ByVal StnMaster As StationMaster) As Boolean Implements ICoreUIService.InsertStation
    Return WoodTRACKCoreService.InsertStationMaster(StnMaster)
  End Function

  Public Function UpdateStation(ByVal StnMaster As StationMaster) As Boolean Implements ICoreUIService.UpdateStation
    Return WoodTRACKCoreService.UpdateStationMaster(StnMaster)
  End Function

  ''' <summary>
  ''' The argument is used as the station name in the delete.
  ''' </summary>
  Public Function DeleteStation(ByVal LineNumber As String) As Boolean Implements ICoreUIService.DeleteStation
    Return WoodTRACKCoreService.DeleteStationMaster(LineNumber)
  End Function

  ''' <summary>
  ''' Returning inside Using disposes the connection. AddTableMaster's error message is dropped, so
  ''' the caller sees only True or False, and False also when the database cannot be opened.
  ''' </summary>
  Public Function TableMaster_Insert(ByVal pTableMaster As TableMaster) As Boolean Implements ICoreUIService.TableMaster_Insert
    Dim errMsg As String = String.Empty
    Using conn As New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
      If WoodTRACKCoreService.OpenConnection(conn) Then
        Return WoodTRACKCoreService.AddTableMaster(conn.CreateCommand(), pTableMaster, errMsg)
      End If
      conn.Close()
    End Using
    Return False
  End Function

  Public Function TableMaster_Update(ByVal pTableMaster As TableMaster) As Boolean Implements ICoreUIService.TableMaster_Update
    Dim errMsg As String = String.Empty
    Using conn As New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
      If WoodTRACKCoreService.OpenConnection(conn) Then
        Return WoodTRACKCoreService.UpdateTableMaster(conn.CreateCommand(), pTableMaster, errMsg)
      End If
      conn.Close()
    End Using
    Return False
  End Function

  ''' <summary>
  ''' Returns an empty list when the database cannot be opened, so a failure looks the same as no
  ''' matching records, and errMsg is not passed back.
  ''' </summary>
  Public Function TableMaster_GetByRecordId(ByVal RecId As Integer) As List(Of TableMaster) Implements ICoreUIService.TableMaster_GetByRecordId
    Dim errMsg As String = String.Empty
    Dim tables As New List(Of TableMaster)
    Using conn As New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
      If WoodTRACKCoreService.OpenConnection(conn) Then
        WoodTRACKCoreService.GetTableMasters(conn, RecId, errMsg, tables)
      End If
    End Using
    Return tables
  End Function

  Public Function TableMaster_GetByTableName(ByVal TblName As String) As List(Of TableMaster) Implements ICoreUIService.TableMaster_GetByTableName
    Dim errMsg As String = String.Empty
    Dim tables As New List(Of TableMaster)
    Using conn As New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
      If WoodTRACKCoreService.OpenConnection(conn) Then
        WoodTRACKCoreService.GetTableMasterByName(conn, TblName, errMsg, tables)
      End If
    End Using
    Return tables
  End Function

  Public Function TableMaster_GetAll() As List(Of TableMaster) Implements ICoreUIService.TableMaster_GetAll
    Dim errMsg As String = String.Empty
    Dim tables As New List(Of TableMaster)
    Using conn As New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
      If WoodTRACKCoreService.OpenConnection(conn) Then
        WoodTRACKCoreService.GetTableMasters(conn, errMsg, tables)
      End If
    End Using
    Return tables
  End Function

  ''' <summary>
  ''' Unlike the core service's add method, a Nothing callback is ignored. Repeated subscriptions
  ''' from one session are still all added.
  ''' </summary>
  Private Sub AddCoreUIServiceEvents(ByVal coreuiserviceevent As ICoreUIServiceEvents)
    SyncLock mCoreUIServiceEvents
      If coreuiserviceevent IsNot Nothing Then
        mCoreUIServiceEvents.Add(coreuiserviceevent)
      End If
    End SyncLock
  End Sub

  ''' <summary>
  ''' Any exception inside the search is swallowed, leaving the list unchanged.
  ''' </summary>
  Private Shared Sub RemoveCoreUIServiceEvents(ByVal coreuiserviceevent As ICoreUIServiceEvents)
    SyncLock mCoreUIServiceEvents
      Try
        ' Mono hands out a new callback proxy on every call, and such a proxy never Equals another:
        ' the entry to drop is the same proxy or one of the same session.
        Dim i = mCoreUIServiceEvents.FindIndex(Function(e) e Is coreuiserviceevent OrElse DirectCast(e, IContextChannel).SessionId = DirectCast(coreuiserviceevent, IContextChannel).SessionId)
        If i >= 0 Then mCoreUIServiceEvents.RemoveAt(i)
      Catch ex As Exception
      End Try
    End SyncLock
  End Sub

  ''' <summary>
  ''' Re-enters the list lock for each entry. Because SyncLock can be re-entered by the same thread,
  ''' this also works if called while the lock is held.
  ''' </summary>
  Private Shared Sub RemoveEvents(ByVal events As List(Of ICoreUIServiceEvents))
    If events.Count > 0 Then
      For Each coreuiserviceevent In events
        Try
          RemoveCoreUIServiceEvents(coreuiserviceevent)
        Catch ex As Exception
        End Try
      Next
      events.Clear()
    End If
  End Sub

End Class
