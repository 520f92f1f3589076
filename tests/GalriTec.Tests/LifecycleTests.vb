''' <summary>
''' Start and stop, the database state and the settings file: each test starts its own
''' stand-in and core, since it stops one of them.
''' </summary>
Public Class LifecycleTests

    <Fact>
    Public Sub DatabaseStateIsReportedOpenThenClosedWhenTheDatabaseGoes()
        Using host As New CoreHost()
            Dim events As New MonitorCallbacks()
            Dim ui = CoreHost.Monitor(events)
            Try
                ui.Subscribe()
                Dim statuses = ui.GetServiceStatuses()
                Assert.Equal({"GalriTec_Evermark", "GalriTec_CustomerDataBase"}, statuses.Select(Function(s) s.ServiceName))
                Assert.True(statuses.All(Function(s) s.IsOpen))

                host.StopSql()
                ' Each round calls GetStationList so the core uses the database before the
                ' statuses are read again; the loop ends early once none is open, and the assert
                ' after it fails if ten rounds were not enough.
                For attempt = 1 To 10
                    ui.GetStationList()
                    statuses = ui.GetServiceStatuses()
                    If Not statuses.Any(Function(s) s.IsOpen) Then Exit For
                Next
                Assert.False(statuses.Any(Function(s) s.IsOpen))
                Dim changed As ServiceStatus = Nothing
                ' Waits up to 10 s for the first ServiceStateChanged callback, which must report
                ' that GalriTec_Evermark closed.
                Assert.True(events.States.TryTake(changed, 10000))
                Assert.Equal("GalriTec_Evermark", changed.ServiceName)
                Assert.False(changed.IsOpen)
            Finally
                CoreHost.Abort(ui)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub StopClosesBothHostsAndEndsTheProcess()
        Using host As New CoreHost()
            ' The PID is read before stopping, because stopping removes the lock file.
            Dim pid = Integer.Parse(File.ReadAllText(CoreHost.LockFile).Trim())
            Assert.Contains("Initializing DB Purge Manager", CoreHost.EventLogText())
            host.StopCore()
            Assert.Contains("Shutting down PortalObservations Purge Manager", CoreHost.EventLogText())
            Assert.False(Directory.Exists("/proc/" & pid))
            Assert.False(File.Exists(CoreHost.LockFile))
            ' Any exception will do, since after the stop nothing listens on the monitor's port.
            Assert.ThrowsAny(Of Exception)(Sub() CoreHost.Monitor(New MonitorCallbacks()).GetVersion())
            ' A new start works only because the stop left no lock file behind.
            host.StartCore()
            Dim ui = CoreHost.Monitor(New MonitorCallbacks())
            Assert.Equal("1.0.0.0", ui.GetVersion())
            CoreHost.Abort(ui)
        End Using
    End Sub

    <Fact>
    Public Sub ASettingsFileThatFailsToLoadIsRenamedAsideAndDefaultsAreUsed()
        Dim folder = Path.GetDirectoryName(CoreHost.SettingsFile)
        Using host As New CoreHost(False)
            Dim good = File.ReadAllText(CoreHost.SettingsFile)
            ' This assumes the repository's settings file holds value="180"; if it does not,
            ' Replace changes nothing and bad equals good.
            Dim bad = good.Replace("key=""ObservationLogPurgeDays"" value=""180""", "key=""ObservationLogPurgeDays"" value=""many""")
            File.WriteAllText(CoreHost.SettingsFile, bad)
            Try
                host.StartCore()
                ' The core's threads read the settings after OnStart has opened the hosts.
                CoreHost.WaitUntil(Function()
                                       ' The core may be renaming or writing the file while it is
                                       ' read, so an IOException counts as not yet and the wait
                                       ' retries.
                                       Try
                                           Return Directory.GetFiles(folder, "WoodTRACK.Velvalin.Core.config.bad_*").Any() AndAlso
                                               File.ReadAllText(CoreHost.SettingsFile).Contains("dbserver.example\SQLEXPRESS")
                                       Catch ex As IOException
                                           Return False
                                       End Try
                                   End Function, "the bad file put aside and the defaults written", 30)
                ' Exactly one file must have been put aside, and it must hold the spoiled text
                ' unchanged.
                Assert.Equal(bad, File.ReadAllText(Directory.GetFiles(folder, "WoodTRACK.Velvalin.Core.config.bad_*").Single()))
            Finally
                ' Removes the files put aside so that later runs find no stray copies.
                For Each aside In Directory.GetFiles(folder, "*.bad_*")
                    File.Delete(aside)
                Next
                CoreHost.WriteSettings(good)
            End Try
        End Using
    End Sub

End Class
