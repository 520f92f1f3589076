Imports System.Windows.Forms
Imports GalriTec.Velvalin.CoreUI

''' <summary>A fresh stand-in and core for the monitor's tests, and the monitor's settings.</summary>
Public Class MonitorFixture
    Inherits CoreHost

    ''' <summary>
    ''' Captures the settings file's text before the constructor overwrites it, or Nothing when the
    ''' file does not exist. Dispose uses this to put the file back exactly as it was, or to remove
    ''' it.
    ''' </summary>
    Private ReadOnly mSettingsBefore As String = If(File.Exists(MonitorSettings.File), File.ReadAllText(MonitorSettings.File), Nothing)

    ''' <summary>
    ''' xUnit builds one instance of this fixture for the whole "monitor" collection. Everything set
    ''' here therefore holds for every test in that collection until Dispose runs.
    ''' </summary>
    Public Sub New()
        ' Writes this fixture's settings before any monitor window is opened. The earlier contents
        ' are already held in mSettingsBefore.
        MonitorSettings.Write()
        ' The monitor's settings are read once per process, here.
        App.Configuration.StationViewOrder = ""
    End Sub

    ''' <summary>
    ''' The base host is disposed first, and only then is the settings file restored.
    ''' </summary>
    Public Overrides Sub Dispose()
        MyBase.Dispose()
        ' Deleting the file when none existed before leaves the folder as it was found. Otherwise
        ' the captured text is written back unchanged.
        If mSettingsBefore Is Nothing Then File.Delete(MonitorSettings.File) Else File.WriteAllText(MonitorSettings.File, mSettingsBefore)
    End Sub
End Class

''' <summary>
''' This name ties MonitorTests to MonitorFixture. xUnit runs tests in one collection one after
''' another, so they share App.Configuration and the settings file without running at the same time.
''' </summary>
<CollectionDefinition("monitor")>
Public Class MonitorCollection
    Implements ICollectionFixture(Of MonitorFixture)
End Class

''' <summary>The monitor's jobs through frmMain and the classes it creates.</summary>
<Collection("monitor")>
Public Class MonitorTests
    ''' <summary>
    ''' The status text tsslCoreServiceStatus shows while the core is reachable. Several tests
    ''' compare against it.
    ''' </summary>
    Private Const CoreOnline As String = "Monitoring Core Service is Online"
    Private ReadOnly mHost As MonitorFixture

    Public Sub New(host As MonitorFixture)
        mHost = host
        ' Clears any ambient System.Transactions transaction on this thread, so calls made by this
        ' test do not join one left behind.
        Transactions.Transaction.Current = Nothing
    End Sub

    ''' <summary>Station rows whose name starts with the prefix, as name|description|address|state.</summary>
    Private Shared Function RowsOf(window As MonitorWindow, prefix As String) As List(Of String)
        ' Filtering by prefix keeps rows from other tests' stations in the shared database out of
        ' the comparison. For example, prefix "GR-" keeps only GR-A, GR-B and GR-C.
        Return window.Rows().Where(Function(r) r.StartsWith(prefix)).ToList()
    End Function

    <Fact>
    Public Sub HostWatchConnectsWhileTheCoreRunsAndClearsTheGridWhenItStops()
        mHost.SignedInStation("HW-1")
        mHost.StopCore()
        mHost.StartCore()
        Using window As New MonitorWindow()
            window.WaitFor(Function() window.Status("tsslCoreServiceStatus") = CoreOnline AndAlso window.Status("tsslGalriTecDBStatus") = "WoodTRACK is Online", "online")
            ' The state reads "Is Offline" because this station has only signed in and has not
            ' reported itself running. The grid test turns it online through SetStationStatus.
            window.WaitFor(Function() RowsOf(window, "HW-1").SequenceEqual({"HW-1|Station HW-1|127.0.0.1|Is Offline"}), "station row")

            ' Stopping the core must empty the whole grid, not only this test's row, so this check
            ' uses Rows().Count rather than RowsOf.
            mHost.StopCore()
            window.WaitFor(Function() window.Status("tsslCoreServiceStatus") = "Monitoring Core Service is Offline" AndAlso window.Rows().Count = 0 AndAlso
                               window.Status("tsslGalriTecDBStatus") = "WoodTRACK is Offline", "offline")
            mHost.StartCore()
            ' After the restart only the row count is checked: HW-1 must come back exactly once.
            window.WaitFor(Function() window.Status("tsslCoreServiceStatus") = CoreOnline AndAlso RowsOf(window, "HW-1").Count = 1, "back online")
        End Using
    End Sub

    <Fact>
    Public Sub GridShowsStationsInTheConfiguredOrderAndFollowsTheirStatus()
        ' GR-B's token is kept so it can report a status later. The stations are created in the
        ' order B, A, C, so only the configured order can explain the expected C, A, B.
        Dim token = mHost.SignedInStation("GR-B")
        mHost.SignedInStation("GR-A")
        mHost.SignedInStation("GR-C")
        ' GR-B is not named in the order, yet it is expected last. Stations missing from
        ' StationViewOrder therefore follow the ones that are listed.
        App.Configuration.StationViewOrder = "GR-C,GR-A"
        ' The Finally resets the order even when an assertion fails, because the configuration is
        ' shared across the collection.
        Try
            Using window As New MonitorWindow()
                window.WaitFor(Function() window.Status("tsslGalriTecDBStatus") = "WoodTRACK is Online", "online")
                ' A short-lived monitor client asks the core for a station list update, which is
                ' what makes the open window show all three rows. The client is aborted as soon as
                ' the call returns.
                Dim ui = CoreHost.Monitor(New MonitorCallbacks())
                ui.UpdateStationList()
                CoreHost.Abort(ui)
                window.WaitFor(Function() RowsOf(window, "GR-").Select(Function(r) r.Split("|"c)(0)).SequenceEqual({"GR-C", "GR-A", "GR-B"}), "ordered rows")

                Dim station = CoreHost.Station()
                ' GR-B reports IsRunning through its sign-in token. Only its row may turn "Is
                ' Online"; GR-A must stay offline.
                Assert.False(station.SetStationStatus(token, New StationStatus With {.IsRunning = True}).IsError)
                CoreHost.Abort(station)
                window.WaitFor(Function() RowsOf(window, "GR-B").Single().EndsWith("|Is Online"), "GR-B online")
                Assert.EndsWith("|Is Offline", RowsOf(window, "GR-A").Single())
            End Using
        Finally
            App.Configuration.StationViewOrder = ""
        End Try
    End Sub

    ''' <summary>Runs work on the dialog's thread.</summary>
    Private Shared Sub OnDialog(dialog As Form, work As Action)
        ' Control.Invoke runs the work on the thread that owns the dialog and blocks until it is
        ' done. Windows Forms controls must only be touched from that thread.
        dialog.Invoke(work)
    End Sub

    Private Shared Sub Type(dialog As Form, name As String, text As String)
        ' Find searches child controls recursively. Single throws when no control, or more than
        ' one, has the name, so a renamed control fails the test here.
        OnDialog(dialog, Sub() dialog.Controls.Find(name, True).Single().Text = text)
    End Sub

    Private Shared Sub Click(dialog As Form, name As String, Optional wait As Boolean = True)
        Dim button = DirectCast(dialog.Controls.Find(name, True).Single(), Button)
        ' With wait False the click is queued through BeginInvoke and this call returns at once.
        ' That is needed when the click opens a modal box, because a blocking Invoke would not
        ' return until the box closed.
        If wait Then dialog.Invoke(New Action(AddressOf button.PerformClick)) Else dialog.BeginInvoke(New Action(AddressOf button.PerformClick))
    End Sub

    Private Shared Sub SelectStation(dialog As Form, name As String)
        OnDialog(dialog, Sub()
                             Dim list = DirectCast(dialog.Controls.Find("lvwStations", True).Single(), ListView)
                             ' Exactly one list item must carry the name, or Single throws.
                             list.Items.Cast(Of ListViewItem)().Single(Function(i) i.Text = name).Selected = True
                         End Sub)
    End Sub

    <Fact>
    Public Sub EditStationsAddsUpdatesReordersAndDeletesAndTheGridFollows()
        Using window As New MonitorWindow()
            window.WaitFor(Function() window.Status("tsslCoreServiceStatus") = CoreOnline, "online")
            ' The menu item opens the edit dialog modally, so the click is queued. WaitForForm
            ' then picks up the dialog once it is shown.
            window.Form.BeginInvoke(New Action(AddressOf window.Menu("mnuToolsEditStations").PerformClick))
            Dim dialog = MonitorWindow.WaitForForm(Of frmEditStations)()
            ' Each pass clicks New before filling the fields and then Add. Both stations get type
            ' Scanner and the description "Line " followed by their name.
            For Each name In {"ED-1", "ED-2"}
                Click(dialog, "btnNew")
                Type(dialog, "txtName", name)
                Type(dialog, "txtType", "Scanner")
                Type(dialog, "txtDescription", "Line " & name)
                Click(dialog, "btnAdd")
            Next
            SelectStation(dialog, "ED-1")
            Type(dialog, "txtDescription", "Planer line")
            Click(dialog, "btnUpdate")
            SelectStation(dialog, "ED-2")
            Click(dialog, "btnMoveUp")
            Click(dialog, "btnClose")
            ' The empty field between the pipes is the address, which these stations never
            ' received. ED-2 comes first because of the earlier Move Up.
            window.WaitFor(Function() RowsOf(window, "ED-").SequenceEqual({"ED-2|Line ED-2||Is Offline", "ED-1|Planer line||Is Offline"}), "added rows")
            ' StartsWith lets the saved order hold further names after ED-2 and ED-1.
            Assert.StartsWith("ED-2,ED-1", App.Configuration.StationViewOrder)

            window.Form.BeginInvoke(New Action(AddressOf window.Menu("mnuToolsEditStations").PerformClick))
            dialog = MonitorWindow.WaitForForm(Of frmEditStations)()
            SelectStation(dialog, "ED-2")
            ' Delete opens a confirmation box modally, so its click must not block.
            Click(dialog, "btnDelete", False)
            ' The confirmation box is recognised as a new form that carries the same caption as
            ' the edit dialog.
            Dim question = MonitorWindow.WaitForForm(Of Form)(Function(f) f IsNot dialog AndAlso f.Text = dialog.Text)
            ' The ampersand is removed because button text can carry a mnemonic marker, as in
            ' "&Yes".
            question.Invoke(New Action(Sub() question.Controls.OfType(Of Button)().Single(Function(b) b.Text.Replace("&", "") = "Yes").PerformClick()))
            Click(dialog, "btnClose")
            window.WaitFor(Function() RowsOf(window, "ED-").SequenceEqual({"ED-1|Planer line||Is Offline"}), "deleted row")
        End Using
        ' Clears the order the dialog saved, so later tests in the collection start with none.
        App.Configuration.StationViewOrder = ""
    End Sub

    <Fact>
    Public Sub DoubleClickOnAnAddressStartsTheViewerWithIt()
        mHost.SignedInStation("VNC-1")
        mHost.Sql("UPDATE [KDM_MODU_MASTER] SET [KDM_IPADDR] = '10.20.30.40' WHERE [KDM_STATION] = 'VNC-1'")
        ' Removing the arguments file first means any file found later can only come from this
        ' double-click.
        File.Delete(MonitorSettings.ViewerArgs)
        Using window As New MonitorWindow()
            window.WaitFor(Function() window.Status("tsslGalriTecDBStatus") = "WoodTRACK is Online", "online")
            Dim ui = CoreHost.Monitor(New MonitorCallbacks())
            ui.UpdateStationList()
            CoreHost.Abort(ui)
            window.WaitFor(Function() RowsOf(window, "VNC-1").Count = 1, "station row")
            window.Ui(Sub()
                          ' Column 2 is the address, the third field of a row.
                          Dim grid = window.Find(Of DataGridView)("dgvStationStatus")
                          Dim row = grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells(0).Value) = "VNC-1").Index
                          grid.CurrentCell = grid(2, row)
                          ' OnCellDoubleClick is protected, so reflection calls it on cell (2,
                          ' row). This raises the grid's CellDoubleClick handlers as a real
                          ' double-click would.
                          GetType(DataGridView).GetMethod("OnCellDoubleClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).
                              Invoke(grid, {New DataGridViewCellEventArgs(2, row)})
                      End Sub)
        End Using
        ' The file appears asynchronously, so the test polls every 200 ms for up to 10 seconds. If
        ' it never appears, ReadAllText throws FileNotFoundException.
        Dim deadline = DateTime.Now.AddSeconds(10)
        Do Until File.Exists(MonitorSettings.ViewerArgs) OrElse DateTime.Now > deadline
            Threading.Thread.Sleep(200)
        Loop
        ' The address comes first, followed by the fixed options. Trim drops any trailing newline.
        Assert.Equal("10.20.30.40 -passwd <VNC_PASSWORD> -scale 100", File.ReadAllText(MonitorSettings.ViewerArgs).Trim())
    End Sub

    <Fact>
    Public Sub WindowSettingsAreRestoredAndSavedOnExit()
        ' These values are set before the window is created, so the window must restore them when
        ' it opens.
        App.Configuration.Bounds = New Drawing.Rectangle(40, 50, 1000, 420)
        App.Configuration.KeepWindowOnTop = False
        App.Configuration.MinimizeToSysTray = False
        Using window As New MonitorWindow()
            Assert.Equal(New Drawing.Rectangle(40, 50, 1000, 420), window.Ui(Function() window.Form.Bounds))
            window.Ui(Sub()
                          ' Checking KeepWindowOnTop must set TopMost at once, as the next
                          ' assertion shows. Both choices must also reach the saved file on exit.
                          window.Find(Of CheckBox)("chkKeepWindowOnTop").Checked = True
                          window.Find(Of CheckBox)("chkMinimizeToSysTray").Checked = True
                      End Sub)
            Assert.True(window.Ui(Function() window.Form.TopMost))
            window.Ui(Sub() window.Menu("mnuHelpAbout").PerformClick())
            Dim about = MonitorWindow.WaitForForm(Of AboutBox)()
            Assert.Contains("1.0.0.0", about.Invoke(Function() String.Join(" ", about.Controls.Cast(Of Control)().Select(Function(c) c.Text))).ToString())
            about.Invoke(New Action(AddressOf about.Close))
            ' Leaving through File > Exit is what saves the settings read below.
            window.Ui(Sub() window.Menu("mnuFileExit").PerformClick())
        End Using
        Dim saved = File.ReadAllText(MonitorSettings.File)
        ' The checks match the saved JSON text directly, including the ": " spacing and Bounds
        ' stored as one comma-separated string.
        Assert.Contains("""KeepWindowOnTop"": true", saved)
        Assert.Contains("""MinimizeToSysTray"": true", saved)
        Assert.Contains("""Bounds"": ""40, 50, 1000, 420""", saved)
    End Sub

    <Fact>
    Public Sub TheProgramStartsOnceAndPutsABadSettingsFileAside()
        ' The built executable is located under the solution root, the build configuration and the
        ' net48 output folder.
        Dim exe = Path.Combine(CoreHost.Root, "GalriTec.Velvalin.CoreUI", "bin", CoreHost.BuildConfig, "net48", "WoodTRACK.Velvalin.CoreUI.exe")
        ' Removing leftover .baj files lets the later Single see only the file made by this run.
        For Each aside In Directory.GetFiles(MonitorSettings.Folder, "AppConfig-*.baj")
            File.Delete(aside)
        Next
        File.WriteAllText(MonitorSettings.File, "{ this is not json")
        ' The program is started under mono without the shell, so a Process is returned that can
        ' be watched and killed.
        Dim first = Process.Start(New ProcessStartInfo("mono", $"""{exe}""") With {.UseShellExecute = False})
        Try
            Dim deadline = DateTime.Now.AddSeconds(30)
            ' The program has settled once an aside .baj file exists and the settings file ends
            ' with "}". An IOException while the file is still being written counts as not settled
            ' yet.
            Dim settled = Function()
                              Try
                                  Return Directory.GetFiles(MonitorSettings.Folder, "AppConfig-*.baj").Any() AndAlso File.ReadAllText(MonitorSettings.File).TrimEnd().EndsWith("}")
                              Catch ex As IOException
                                  Return False
                              End Try
                          End Function
            Do Until settled() OrElse DateTime.Now > deadline
                Threading.Thread.Sleep(200)
            Loop
            ' The aside file must hold the bad text unchanged. The new settings file must carry
            ' the default service name.
            Assert.Equal("{ this is not json", File.ReadAllText(Directory.GetFiles(MonitorSettings.Folder, "AppConfig-*.baj").Single()))
            Assert.Contains("""ServiceNameHost"": ""WoodTRACKVelvalinCore""", File.ReadAllText(MonitorSettings.File))
            Threading.Thread.Sleep(3000)

            ' The second start must exit on its own within 30 seconds with code 0 while the first
            ' keeps running. This shows that only one instance stays up.
            Dim second = Process.Start(New ProcessStartInfo("mono", $"""{exe}""") With {.UseShellExecute = False})
            Assert.True(second.WaitForExit(30000))
            Assert.Equal(0, second.ExitCode)
            Assert.False(first.HasExited)
        Finally
            ' Cleanup kills the first instance, removes the aside files and rewrites the fixture's
            ' settings, so the remaining tests in the collection see them again.
            If Not first.HasExited Then first.Kill()
            For Each aside In Directory.GetFiles(MonitorSettings.Folder, "AppConfig-*.baj")
                File.Delete(aside)
            Next
            MonitorSettings.Write()
        End Try
    End Sub

End Class
