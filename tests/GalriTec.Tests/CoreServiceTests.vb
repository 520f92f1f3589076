Imports System.Reflection
Imports GalriTec.Velvalin.Core

''' <summary>The monitor's service, station tracking and purge on a running core.</summary>
<Collection("core")>
Public Class CoreServiceTests
    ''' <summary>
    ''' The shared CoreHost from the "core" collection, so every test in this class runs against one
    ''' database and one core; rows persist between tests, which is why each test uses station names
    ''' of its own.
    ''' </summary>
    Private ReadOnly mHost As CoreHost

    Public Sub New(host As CoreHost)
        mHost = host
        ' Mono's WCF client leaves an ambient transaction on the calling thread; the core's own
        ' code run here must not enlist in it.
        Transactions.Transaction.Current = Nothing
    End Sub

    ''' <summary>
    ''' Keys follow from the name, so "UI-A" gives ActivationKey "AK-UI-A" and LicenseKey "LK-UI-A";
    ''' calling it again with the same name and a new description builds the payload for an update.
    ''' </summary>
    Private Shared Function NewStation(name As String, description As String) As StationMaster
        Return New StationMaster With {.Name = name, .StationType = "Scanner", .Description = description, .ActivationKey = "AK-" & name, .LicenseKey = "LK-" & name}
    End Function

    <Fact>
    Public Sub MonitorAddsListsUpdatesAndDeletesStationsAndHearsOfEachChange()
        Dim events As New MonitorCallbacks()
        Dim ui = CoreHost.Monitor(events)
        Try
            Assert.Equal("1.0.0.0", ui.GetVersion())
            ' Subscribing before any change is what lets the core's StationChanged callbacks reach
            ' events.
            ui.Subscribe()
            Assert.True(ui.InsertStation(NewStation("UI-A", "Saw line")))
            Assert.True(ui.InsertStation(NewStation("UI-B", "Planer")))
            ' The name is what makes a station a duplicate: a second "UI-A" is refused with False
            ' even though its description differs.
            Assert.False(ui.InsertStation(NewStation("UI-A", "again")))
            Dim listed = ui.GetStationList()
            Assert.Equal("Planer", listed.Single(Function(s) s.Name = "UI-B").Description)
            ' Each change in this test is followed by UpdateStationList before waiting, and the
            ' wait then expects the matching callback.
            Assert.True(ui.UpdateStationList())
            ' WaitForStation consumes and drops callbacks that do not match, so the StationAdded
            ' for UI-A is taken and skipped while it looks for UI-B.
            events.WaitForStation(StationEventType.StationAdded, "UI-B")

            Assert.True(ui.UpdateStation(NewStation("UI-A", "Saw line 2")))
            Assert.False(ui.UpdateStation(NewStation("UI-X", "missing")))
            ui.UpdateStationList()
            ' The condition makes sure the callback carries the new description, not just any
            ' StationUpdated for UI-A.
            events.WaitForStation(StationEventType.StationUpdated, "UI-A", Function(s) s.StnMaster.Description = "Saw line 2")

            Assert.True(ui.DeleteStation("UI-B"))
            ' Deleting a name that is already gone reports False rather than throwing.
            Assert.False(ui.DeleteStation("UI-B"))
            ui.UpdateStationList()
            events.WaitForStation(StationEventType.StationRemoved, "UI-B")
            Assert.DoesNotContain(ui.GetAllStations(), Function(s) s.Name = "UI-B")
            Assert.Contains(ui.GetAllStations(), Function(s) s.Name = "UI-A")
        Finally
            ' The channel is aborted in Finally, so an assert that fails does not leave this
            ' monitor connected for the tests that follow.
            CoreHost.Abort(ui)
        End Try
    End Sub

    <Fact>
    Public Sub MonitorsThatUnsubscribeOrGoAwayAreNoLongerCalled()
        Dim leftEvents As New MonitorCallbacks(), liveEvents As New MonitorCallbacks()
        Dim leaving = CoreHost.Monitor(leftEvents)
        Dim gone = CoreHost.Monitor(New MonitorCallbacks())
        Dim ui = CoreHost.Monitor(liveEvents)
        ' Recounts each time it is called how often "from active list" appears across the core's
        ' event log files.
        Dim drops = Function() Text.RegularExpressions.Regex.Matches(CoreHost.EventLogText(), "from active list").Count
        Try
            leaving.Subscribe()
            leaving.Unsubscribe()
            gone.Subscribe()
            ' This monitor's channel is aborted while it is still subscribed, without calling
            ' Unsubscribe.
            CoreHost.Abort(gone)
            ui.Subscribe()
            Assert.True(ui.InsertStation(NewStation("UI-GONE", "Edger")))
            ui.UpdateStationList()
            liveEvents.WaitForStation(StationEventType.StationAdded, "UI-GONE")
            Dim dropsAfterFirst = drops()

            Assert.True(ui.UpdateStation(NewStation("UI-GONE", "Edger 2")))
            ui.UpdateStationList()
            liveEvents.WaitForStation(StationEventType.StationUpdated, "UI-GONE")
            ' If the core still tried the aborted monitor on the second change, another "from
            ' active list" entry would appear and the counts would differ.
            Assert.Equal(dropsAfterFirst, drops())
            ' The monitor that unsubscribed before any change must have received no station
            ' callbacks at all.
            Assert.Empty(leftEvents.Stations)
        Finally
            CoreHost.Abort(leaving)
            CoreHost.Abort(ui)
        End Try
    End Sub

    <Fact>
    Public Sub StatusFromAStationPutsItOnLineForTheMonitors()
        ' The row already holds a token, and SetStationStatus needs that token.
        Dim token = mHost.SignedInStation("ST-ON")
        Dim events As New MonitorCallbacks()
        Dim ui = CoreHost.Monitor(events)
        Dim station = CoreHost.Station()
        Try
            ui.Subscribe()
            ui.UpdateStationList()
            ' Waiting for StationAdded first makes sure the core tracks ST-ON before its status
            ' arrives.
            events.WaitForStation(StationEventType.StationAdded, "ST-ON")
            Dim response = station.SetStationStatus(token, New StationStatus With {.IsEnabled = True, .IsRunning = True})
            Assert.False(response.IsError)
            ' A status that is enabled and running brings a StationLoggedOn callback whose info
            ' shows the station on line.
            Dim info = events.WaitForStation(StationEventType.StationLoggedOn, "ST-ON")
            Assert.True(info.IsOnLine)
            Assert.True(ui.GetAllStations().Single(Function(s) s.Name = "ST-ON").StnStatus.IsRunning)
        Finally
            CoreHost.Abort(ui)
            CoreHost.Abort(station)
        End Try
    End Sub

    ''' <summary>Gives the test access to the manager's list and idle check.</summary>
    Private Class IdleStationManager
        Inherits StationManager
        ''' <summary>
        ''' Appends straight to the manager's list, so the test picks each station's LastTxTime
        ''' itself.
        ''' </summary>
        Public Sub Track(info As StationInfo)
            mStnInfoList.Add(info)
        End Sub
        Public Sub CheckIdle()
            CheckForIdleStations()
        End Sub
    End Class

    <Fact>
    Public Sub StationsIdleForMoreThan45SecondsGoOffLineAndLoseTheirToken()
        mHost.SignedInStation("IDLE-1")
        mHost.SignedInStation("BUSY-1")
        Dim manager As New IdleStationManager()
        Dim changed As New List(Of String)
        AddHandler manager.StationChanged, Sub(type, info) changed.Add(type.ToString() & ":" & info.Name)
        Dim idle As New StationInfo(New StationMaster With {.Name = "IDLE-1"})
        idle.StationLoggedOn()
        ' 46 s is past the 45 s limit, so IDLE-1 goes off line; BUSY-1 at 40 s stays within it.
        idle.LastTxTime = DateTime.Now.AddSeconds(-46)
        Dim busy As New StationInfo(New StationMaster With {.Name = "BUSY-1"})
        busy.StationLoggedOn()
        busy.LastTxTime = DateTime.Now.AddSeconds(-40)
        manager.Track(idle)
        manager.Track(busy)

        ' Runs one idle check on the test thread, so all its effects are visible once it returns.
        manager.CheckIdle()

        Assert.False(idle.IsOnLine)
        Assert.True(busy.IsOnLine)
        ' Only the idle station raises a change, and the type recorded for it is StationLoggedOn.
        Assert.Equal({"StationLoggedOn:IDLE-1"}, changed)
        ' Going off line clears the idle station's token column to NULL; the busy station keeps
        ' its token.
        Assert.Equal(DBNull.Value, mHost.Scalar("SELECT [KDM_AUTH_TOKEN] FROM [KDM_MODU_MASTER] WHERE [KDM_STATION] = 'IDLE-1'"))
        Assert.NotEqual(DBNull.Value, mHost.Scalar("SELECT [KDM_AUTH_TOKEN] FROM [KDM_MODU_MASTER] WHERE [KDM_STATION] = 'BUSY-1'"))
    End Sub

    ''' <summary>
    ''' Calls a non-public, parameterless instance method by its name.
    ''' </summary>
    Private Shared Sub Invoke(target As Object, name As String)
        target.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, Nothing)
    End Sub

    <Fact>
    Public Sub PurgeDeletesObservationsOlderThanTheSettingOnlyWhenItIsOver30Days()
        ' Emptying the table first means the counts below cover only the five rows inserted here.
        mHost.Sql("DELETE FROM [ObservationLog]")
        For Each age In {400, 200, 181, 100, 1}
            mHost.Sql("INSERT INTO [ObservationLog] ([ObservationTime], [Observation]) VALUES (@p0, @p1)", DateTime.Now.AddDays(-age), "age " & age)
        Next
        Dim purge As New DBPurgeManager()
        Invoke(purge, "InitManager")
        Try
            ' With 30 days nothing is purged and all five rows stay, even the one that is 400 days
            ' old.
            App.Configuration.ObservationLogPurgeDays = 30
            Invoke(purge, "ReloadSettings")
            Invoke(purge, "DoPurge")
            Assert.Equal(5, CInt(mHost.Scalar("SELECT COUNT(*) FROM [ObservationLog]")))

            ' With 180 days the rows aged 400, 200 and 181 days are deleted, and the ones aged 100
            ' and 1 remain, which gives a count of 2.
            App.Configuration.ObservationLogPurgeDays = 180
            Invoke(purge, "ReloadSettings")
            Invoke(purge, "DoPurge")
            Assert.Equal(2, CInt(mHost.Scalar("SELECT COUNT(*) FROM [ObservationLog]")))
        Finally
            purge.Shutdown()
        End Try
    End Sub

End Class
