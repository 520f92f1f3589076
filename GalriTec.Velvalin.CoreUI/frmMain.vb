' Watches a host Windows service and, while it runs, keeps a core client whose station and
' database-service reports are shown in a status grid and in status-bar labels. OnLoad restores
' the saved window state, then SetupAndRun sets up logging and starts the service monitor.
' onSvcHostStatusChanged creates or drops _core and subscribes to its connection event and to the
' shared callback events. Every callback is re-posted to the UI thread and then routed through
' stationEventUpdated and its helpers, which find each grid row by the text in column 0. A timer
' polls all stations while _core exists, and closing unsubscribes and stops both workers before
' the window state is saved.
Imports RenleTro.Velvalin.Core
Imports RenleTro.Evermark.Core.txtManagement
Imports RenleTro.Logger
Imports RenleTro.Threading
Imports RenleTro.Utility
Imports RenleTro.Windows.Forms
Imports System.Text.RegularExpressions

Public Class frmMain
    Private Const GalriTec_EVENTGROUP As String = "GalriTec_Evermark"
    Private Const CUSTOMER_EVENTGROUP As String = "GalriTec_CustomerDataBase"

    Private Const ICON_OPEN = 0
    Private Const ICON_TEST = 1
    Private Const ICON_DEV = 2
    Private Const ICON_VMD_TEST = 3
    Private Const ICON_VMD_OPEN = 4
    Private Const ICON_VMD_PARTIAL = 5


    Private _CoreCltSvcMonitor As ServiceMonitor
    ''' <summary>
    ''' Reports on the service named by ServiceNameHost. Its Running status is the only thing that
    ''' creates _core.
    ''' </summary>
    Private _HostCltSvcMonitor As ServiceMonitor
    ''' <summary>
    ''' Backing field for MinimizeToSysTray. _mgrMinToSysTray does not exist until OnLoad, so the
    ''' flag is kept here as well.
    ''' </summary>
    Private _MinimizeToSysTray As Boolean = False
    Private _mgrMinToSysTray As MinToSysTrayMgr
    Private _Stations As List(Of StationMaster)
    Private _SvcStatuses As List(Of ServiceStatus)
    ''' <summary>
    ''' Set only while the host service is running. Nothing tells the timer and the connection
    ''' handler to skip work.
    ''' </summary>
    Private _core As CoreUIClientControl
    Const VALID_IPV4_ADDRESS_REGEX_STRING As String = "(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)"

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        App.AppIcons.SetFormIcon(Me)
        ' Starting at False means that restoring True counts as a change in the property setter,
        ' so the tray manager gets enabled.
        _MinimizeToSysTray = False

    End Sub

    ''' <summary>
    ''' The order of steps matters. The tray manager must exist before RestoreWindowState, because
    ''' the MinimizeToSysTray setter forwards to it. The timer is enabled only after SetupAndRun has
    ''' started monitoring.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        ' The grid starts empty, so every row comes from core reports.
        Me.dgvStationStatus.Rows.Clear()

        _mgrMinToSysTray = New MinToSysTrayMgr(Me, True)

        RestoreWindowState()

        chkKeepWindowOnTop.Checked = Me.TopMost
        ' Reads the manager's own flag, so the checkbox shows what the manager actually applied.
        chkMinimizeToSysTray.Checked = If(_mgrMinToSysTray IsNot Nothing, _mgrMinToSysTray.Enabled, False)

        ' Paints the restored layout before the logging and monitor start-up runs.
        Refresh()

        SetupAndRun()
        tmrStnStatRefsh.Enabled = True

    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        MyBase.OnFormClosing(e)
        CleanupThreadsAndLoggers()

    End Sub

    ''' <summary>
    ''' Handlers are removed first so no callback posts into a closing form. Each worker gets a 1000
    ''' ms graceful wait and a 1200 ms pause, then a forced Shutdown and 1000 ms more if it still
    ''' runs. Together with the 3000 ms thread shutdown, the UI thread can be held for up to about
    ''' 3200 + 3200 + 3000 = 9400 ms.
    ''' </summary>
    Private Sub CleanupThreadsAndLoggers()

        ' Shutdown the Client control.
        If (_core IsNot Nothing) Then
            RemoveHandler _core.ConnectionStatusChanged, AddressOf onConnectionStatusChanged
            RemoveHandler CoreUICallbackHandler.StationEvent, AddressOf onStationEvent
            RemoveHandler CoreUICallbackHandler.ServiceStateStateChanged, AddressOf onServiceStateStateChanged
            _core.ShutdownWithWait(1000)
            System.Threading.Thread.Sleep(1200)
            If (_core.IsRunning) Then
                _core.Shutdown()
                System.Threading.Thread.Sleep(1000)
            End If
            _core = Nothing
        End If

        If (_HostCltSvcMonitor IsNot Nothing) Then
            RemoveHandler _HostCltSvcMonitor.StatusChanged, AddressOf onSvcHostStatusChanged
            _HostCltSvcMonitor.ShutdownWithWait(1000)
            System.Threading.Thread.Sleep(1200)
            If (_HostCltSvcMonitor.IsRunning) Then
                _HostCltSvcMonitor.Shutdown()
                System.Threading.Thread.Sleep(1000)
            End If
            _HostCltSvcMonitor = Nothing
        End If

        RenleTro.Threading.ThreadManager.ShutdownThreads(3000,
                                                             _core
                                                            )

        ' Written last, after the workers have been asked to stop.
        AppLogger.LogMsgUncond(LogLevel.INFO, "{0} is signing off", My.Application.Info.Title)

    End Sub

    ''' <summary>
    ''' Runs after the cleanup in OnFormClosing. The form's bounds and state can still be read here.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        MyBase.OnFormClosed(e)
        SaveWindowState()
    End Sub

    ''' <summary>
    ''' The checkbox handler writes back into this setter. The equality guard ends that loop: the
    ''' second call sees value = TopMost and does nothing.
    ''' </summary>
    Protected Property KeepWindowOnTop As Boolean
        Get
            Return Me.TopMost

        End Get
        Set(value As Boolean)

            If (Not value = Me.TopMost) Then
                Me.TopMost = value
                chkKeepWindowOnTop.Checked = Me.TopMost
            End If

        End Set
    End Property

    ''' <summary>
    ''' Same guard as KeepWindowOnTop. The tray manager is only updated once it exists, which is
    ''' from OnLoad on.
    ''' </summary>
    Protected Property MinimizeToSysTray As Boolean
        Get
            Return _MinimizeToSysTray

        End Get
        Set(value As Boolean)

            If (Not value = _MinimizeToSysTray) Then
                _MinimizeToSysTray = value
                If (_mgrMinToSysTray IsNot Nothing) Then
                    _mgrMinToSysTray.Enabled = _MinimizeToSysTray
                End If
                chkMinimizeToSysTray.Checked = Me.MinimizeToSysTray
            End If

        End Set
    End Property

    Private Sub mnuFileExit_Click(sender As Object, e As EventArgs) Handles mnuFileExit.Click
        Close()
    End Sub

    ''' <summary>
    ''' This menu item is enabled only on the paths that also have a live _core.
    ''' </summary>
    Private Sub mnuToolsEditStations_Click(sender As Object, e As EventArgs) Handles mnuToolsEditStations.Click
        Using myForm As New frmEditStations()
            myForm.ShowDialog()
            If (myForm.StnConfigChanged) Then
                ' The core reloads its list first. Each station then goes through
                ' stationEventUpdated, which adds a row for any station that has none.
                _core.UpdateStationList()
                For Each fStation As StationInfo In _core.GetAllStations()
                    stationEventUpdated(fStation)
                Next
            End If

            ' Applied after the config refresh so that newly added rows are placed as well.
            If (myForm.StnViewOrderChanged) Then
                updateStationOrderInView()
            End If

        End Using


    End Sub

    Private Sub mnuToolsOptions_Click(sender As Object, e As EventArgs) Handles mnuToolsOptions.Click
    End Sub

    Private Sub mnuHelpAbout_Click(sender As Object, e As EventArgs) Handles mnuHelpAbout.Click
        AboutBox.Show()
    End Sub

    Private Sub chkKeepWindowOnTop_CheckedChanged(sender As Object, e As EventArgs) Handles chkKeepWindowOnTop.CheckedChanged
        KeepWindowOnTop = chkKeepWindowOnTop.Checked
    End Sub

    Private Sub chkMinimizeToSysTray_CheckedChanged(sender As Object, e As EventArgs) Handles chkMinimizeToSysTray.CheckedChanged
        MinimizeToSysTray = chkMinimizeToSysTray.Checked

    End Sub

    ''' <summary>
    ''' Station callbacks arrive off the UI thread. BeginInvoke re-posts them asynchronously, and
    ''' any exception in a handler is logged. A StationAdded can follow the snapshot taken on
    ''' connecting, while the core is still loading its stations, so it updates a row it finds.
    ''' </summary>
    Private Sub onStationEvent(eType As StationEventType, StnInfo As StationInfo)

        Try
            If (Me.InvokeRequired) Then
                Me.BeginInvoke(New StationChangedDelegate(AddressOf onStationEvent), eType, StnInfo)
                Return
            End If

            With eType
                ' StationLoggedOn touches only the status cells, not the name or description.
                ' StationRunEnable refreshes the master data and the enabled cell whether or not
                ' the station is online. Any other event type is ignored.
                Select Case eType
                    Case StationEventType.StationAdded
                        stationEventUpdated(StnInfo)
                    Case StationEventType.StationLoggedOn
                        stationEventStatusChanged(StnInfo)
                    Case StationEventType.StationUpdated
                        stationEventUpdated(StnInfo)
                    Case StationEventType.StationRemoved
                        stationEventRemoved(StnInfo)
                    Case StationEventType.StationRunEnable
                        stationEventConfigUpdated(StnInfo)
                End Select
            End With

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "onStationEvent(): {0}", ex.ToString)
        End Try

    End Sub

    Private Sub onServiceStateStateChanged(svc As ServiceStatus)

        Try
            If (Me.InvokeRequired) Then
                Me.BeginInvoke(New ServiceStateChangedDelegate(AddressOf onServiceStateStateChanged), svc)
                Return
            End If

            With svc
                ' Matches against the configured catalog names, but labels each one with its
                ' InitialCatalog value. Services with any other name are ignored.
                Select Case .ServiceName
                    Case App.Configuration.GalriTecCatalog
                        updateStatusBar(tsslGalriTecDBStatus, App.Configuration.GalriTecInitialCatalog, svc.IsOpen)

                    Case App.Configuration.CustomerCatalog
                        updateStatusBar(tsslCustomerDBStatus, App.Configuration.CustomerInitialCatalog, svc.IsOpen)

                End Select
            End With

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ERROR, "onServiceStateStateChanged(): {0}", ex.ToString)
        End Try

    End Sub

    Private Sub SetupAndRun()

        Try
            ' Replaces any earlier loggers. Verbose mode logs from INFO up, otherwise only WARN
            ' and above.
            AppLogger.Clear()
            If (App.Configuration.VerboseLogging) Then
                AppLogger.Add(New RenleTro.Logger.FileLogger(LogLevel.INFO))
            Else
                AppLogger.Add(New RenleTro.Logger.FileLogger(LogLevel.WARN))
            End If

            AppLogger.LogMsgUncond(LogLevel.INFO, "{0} v{1} starting in {2} mode.", My.Application.Info.Title, My.Application.Info.Version, IIf(ControlApp.IsDevelopment, "DEVELOPMENT", "PRODUCTION"))


            ' All three labels start red and offline until the service and connection reports
            ' arrive.
            updateCoreStatusBar(tsslCoreServiceStatus, "Monitoring Core Service", False)

            updateStatusBar(tsslGalriTecDBStatus, App.Configuration.GalriTecInitialCatalog, False)

            updateStatusBar(tsslCustomerDBStatus, App.Configuration.CustomerInitialCatalog, False)


            _HostCltSvcMonitor = New ServiceMonitor(App.Configuration.ServiceNameHost)
            ' The handler is attached before Start so that the monitor's first report is not
            ' missed.
            AddHandler _HostCltSvcMonitor.StatusChanged, AddressOf onSvcHostStatusChanged
            _HostCltSvcMonitor.Start()

        Catch ex As Exception
            ' On failure the form stays open without a monitor, so the station grid stays empty.
            AppLogger.LogMsg(LogLevel.ERROR, "SetupAndRun()", ex.Message & ControlChars.CrLf & ex.ToString)

        End Try

    End Sub


    ''' <summary>
    ''' CreateCells sizes the row to the grid's columns. The row is in the grid before its cells are
    ''' set: setting them pumps queued station events, which must find it. Reordering afterwards
    ''' moves the new station into its configured position.
    ''' </summary>
    Private Sub stationEventAdded(StnInfo As StationInfo)

        Dim row As New DataGridViewRow()

        row.CreateCells(dgvStationStatus)

        Me.SuspendLayout()

        ' Add row to Grid.
        dgvStationStatus.Rows.Add(row)

        ' Set the info about the Station and its current status.
        setStationConfig(row, StnInfo)

        updateStationOrderInView()
        Me.ResumeLayout()

    End Sub

    ''' <summary>
    ''' Adds the station or updates it. The UniqueID is compared with column 0, which
    ''' updateStationMaster fills with the master's name, so a row is found only when the two are
    ''' equal.
    ''' </summary>
    Private Sub stationEventUpdated(StnInfo As StationInfo)

        Dim row As DataGridViewRow = findRowInGrid(StnInfo.UniqueID)
        If (row IsNot Nothing) Then
            setStationConfig(row, StnInfo)
        Else
            stationEventAdded(StnInfo)
        End If

    End Sub

    ''' <summary>
    ''' Does nothing when no row matches.
    ''' </summary>
    Private Sub stationEventRemoved(StnInfo As StationInfo)

        Dim row As DataGridViewRow = findRowInGrid(StnInfo.UniqueID)
        If (row IsNot Nothing) Then
            dgvStationStatus.Rows.Remove(row)
        End If

    End Sub

    ''' <summary>
    ''' An online station gets its enabled cell from StnStatus. An offline one has that cell blanked
    ''' and greyed.
    ''' </summary>
    Private Sub stationEventStatusChanged(StnInfo As StationInfo)

        Dim row As DataGridViewRow = findRowInGrid(StnInfo.UniqueID)
        If (row IsNot Nothing) Then
            updateStatusInStationStatus(row, StnInfo)
            If (StnInfo.IsOnLine) Then
                updateStatusInMachineStatus(row, StnInfo.StnStatus)
            Else
                setDefaultMachineStatusValue(row)

            End If
        End If

    End Sub

    Private Sub stationEventConfigUpdated(StnInfo As StationInfo)

        Dim row As DataGridViewRow = findRowInGrid(StnInfo.UniqueID)
        If (row IsNot Nothing) Then
            updateStationMaster(row, StnInfo.StnMaster)
            updateStatusInMachineStatus(row, StnInfo.StnStatus)
        End If

    End Sub

    ''' <summary>
    ''' The master data goes first, because it writes the name into column 0 that later lookups
    ''' search. A row that was just added is blank until then.
    ''' </summary>
    Private Sub setStationConfig(row As DataGridViewRow, StnInfo As StationInfo)

        updateStationMaster(row, StnInfo.StnMaster)
        updateStatusInStationStatus(row, StnInfo)
        If (StnInfo.IsOnLine) Then
            updateStatusInMachineStatus(row, StnInfo.StnStatus)
        Else
            setDefaultMachineStatusValue(row)

        End If

    End Sub


    ''' <summary>
    ''' With no master the row is left untouched. Columns are 0 name, 1 description, 2 IP address, 3
    ''' online state, 4 uptime in minutes and 5 enabled state.
    ''' </summary>
    Private Sub updateStationMaster(row As DataGridViewRow, master As StationMaster)

        If (master IsNot Nothing) Then
            Me.SuspendLayout()
            row.Tag = master.Name
            row.Cells(0).Value = master.Name
            row.Cells(1).Value = master.Description
            row.Cells(2).Value = master.IPAddress
            Me.ResumeLayout()
            AppLogger.LogMsg(LogLevel.INFO, "Row updateStatusInStationMaster:  ", master.Name, master.IPAddress)
        End If

    End Sub

    Private Sub updateStatusInStationStatus(row As DataGridViewRow, StnInfo As StationInfo)

        Me.SuspendLayout()
        ' Overwrites the IP address that the master data wrote to column 2, so the address
        ' reported with the station wins.
        row.Cells(2).Value = StnInfo.IPAddress
        ' TotalMinutes is a Double, so an uptime of 1 h 30 min 15 s shows as "90.25". StnStatus
        ' must not be Nothing here, unlike in updateStatusInMachineStatus.
        row.Cells(4).Value = StnInfo.StnStatus.UpTime.TotalMinutes.ToString()
        AppLogger.LogMsgUncond(LogLevel.INFO, "Row GetStationInfo:  ", StnInfo.Name, StnInfo.StnStatus.UpTime.TotalMinutes.ToString())


        If (StnInfo.IsOnLine) Then
            setCellContent(row.Cells(3), "Is Online", Color.Black, Color.LimeGreen)
        Else
            setCellContent(row.Cells(3), "Is Offline", Color.White, Color.Red)

        End If

        Me.ResumeLayout()

        Application.DoEvents()

    End Sub

    Private Sub updateStatusInMachineStatus(row As DataGridViewRow, status As StationStatus)

        Me.SuspendLayout()
        ' A missing status is replaced by a default-constructed StationStatus, so the cell still
        ' gets a value and colour.
        If (status Is Nothing) Then
            status = New StationStatus()
        End If

        If (status.IsEnabled) Then
            setCellContent(row.Cells(5), "Is Enable", Color.Black, Color.LimeGreen)
        Else
            setCellContent(row.Cells(5), "Is Disabled", Color.White, Color.Red)
        End If

        AppLogger.LogMsg(LogLevel.INFO, "Row updateStatusInMachineStatus:  ", status.UpTime.TotalMinutes.ToString())
        Me.ResumeLayout()

    End Sub

    Private Sub setDefaultMachineStatusValue(row As DataGridViewRow)

        Me.SuspendLayout()
        ' Nothing clears the cell text, and the light grey background marks it as not applicable.
        setCellContent(row.Cells(5), Nothing, Color.Black, Color.LightGray)
        Me.ResumeLayout()

    End Sub

    Private Sub updateStationOrderInView()

        Me.SuspendLayout()
        ' StationViewOrder is a comma-separated list of names, and empty entries are dropped. Each
        ' name that is found moves its row to the next slot from the top. Names that are not found
        ' use no slot. Rows that are not listed keep their relative order below. Example: "B,,C,X"
        ' on rows A,B,C gives B,A,C, then B,C,A, and X is skipped.
        Dim list As New List(Of String)(App.Configuration.StationViewOrder.Split({","c}, StringSplitOptions.RemoveEmptyEntries))
        Dim index = 0
        For i = 0 To list.Count - 1
            Dim key = list(i)
            Dim row = findRowInGrid(key)
            If (row IsNot Nothing) Then
                ' The row is removed before it is inserted, because a row can belong to the grid
                ' only once.
                dgvStationStatus.Rows.Remove(row)
                dgvStationStatus.Rows.Insert(index, row)
                index += 1
            End If
        Next

        ' Resizes the columns after the reordering has finished.
        dgvStationStatus.AutoResizeColumns()
        Me.ResumeLayout()


    End Sub

    ''' <summary>
    ''' Finds the row row with the specified name in the StationStatus DataGrid.
    ''' </summary>
    ''' <param name="name"></param>
    ''' <returns></returns>
    Private Function FindRowIndex(name As String) As Integer

        ' Both sides are trimmed, so " B " matches "B". Returns the first matching index, or -1
        ' when none match.
        For rowNdx = 0 To dgvStationStatus.Rows.Count - 1
            If (Convert.ToString(dgvStationStatus.Rows(rowNdx).Cells(0).Value).Trim = name.Trim) Then
                Return rowNdx
            End If
        Next
        Return -1

    End Function

    ''' <summary>
    ''' Exact, case-sensitive match on column 0, where an empty cell reads as "". The first matching
    ''' row wins, and Nothing is returned when none match.
    ''' </summary>
    Private Function findRowInGrid(name As String) As DataGridViewRow

        For Each row As DataGridViewRow In dgvStationStatus.Rows
            If (Convert.ToString(row.Cells(0).Value) = name) Then
                Return row
            End If
        Next
        Return Nothing

    End Function

    ''' <summary>
    ''' Green with black text means online, red with white text means offline. AutoToolTip makes the
    ''' label text serve as its tooltip, so the offline branch turns it off to show its own message.
    ''' Refresh repaints at once.
    ''' </summary>
    Private Sub updateStatusBar(sender As ToolStripStatusLabel, dbname As String, isOpened As Boolean)

        Me.SuspendLayout()
        If (isOpened) Then
            sender.Text = $"{dbname} is Online"
            sender.ForeColor = Color.Black
            sender.BackColor = Color.LimeGreen
            sender.ToolTipText = Nothing
            sender.AutoToolTip = True
        Else
            sender.Text = $"{dbname} is Offline"
            sender.ForeColor = Color.White
            sender.BackColor = Color.Red
            sender.ToolTipText = $"The {dbname} is currently Offline. {ControlChars.NewLine} {ControlChars.NewLine}"
            sender.AutoToolTip = False
        End If
        Me.ResumeLayout()
        Refresh()

    End Sub

    ''' <summary>
    ''' Like updateStatusBar, but the offline branch leaves ToolTipText as it was.
    ''' </summary>
    Private Sub updateCoreStatusBar(sender As ToolStripStatusLabel, statusName As String, isConnected As Boolean)

        Me.SuspendLayout()
        If (isConnected) Then
            sender.Text = $"{statusName} is Online"
            sender.ForeColor = Color.Black
            sender.BackColor = Color.LimeGreen
            sender.ToolTipText = Nothing
            sender.AutoToolTip = True
        Else
            sender.Text = $"{statusName} is Offline"
            sender.ForeColor = Color.White
            sender.BackColor = Color.Red
            sender.AutoToolTip = False
        End If
        Me.ResumeLayout()
        Refresh()

    End Sub

    Protected Sub SaveWindowState()

        ' When the form is minimized or maximized, RestoreBounds holds the normal-size rectangle,
        ' so that rectangle is saved instead.
        If (Me.WindowState = FormWindowState.Normal) Then
            App.Configuration.Bounds = Me.Bounds
        Else
            App.Configuration.Bounds = Me.RestoreBounds
        End If

        App.Configuration.WindowState = Me.WindowState
        App.Configuration.KeepWindowOnTop = Me.KeepWindowOnTop
        App.Configuration.MinimizeToSysTray = Me.MinimizeToSysTray
        App.Configuration.Write()

    End Sub


    Protected Sub RestoreWindowState()

        ' Empty bounds, as on a first run, keep the default placement.
        If (Not App.Configuration.Bounds.IsEmpty) Then
            ' Manual placement, or Mono centres the form again when it is shown.
            Me.StartPosition = FormStartPosition.Manual
            Me.Bounds = App.Configuration.Bounds
        End If
        ' Applied after the bounds, so a maximized window restores over the saved normal-size
        ' rectangle.
        Me.WindowState = App.Configuration.WindowState
        ' These go through the property setters, so the checkboxes and the tray manager follow the
        ' saved values.
        KeepWindowOnTop = App.Configuration.KeepWindowOnTop
        MinimizeToSysTray = App.Configuration.MinimizeToSysTray

    End Sub

    Private Shared Sub setCellContent(cell As DataGridViewCell, data As String, clrFore As Color, clrBack As Color)

        ' Nothing clears the cell's text while the colours are still set.
        cell.Value = data
        setCellColor(cell, clrFore, clrBack)

    End Sub

    Private Shared Sub setCellColor(cell As DataGridViewCell, clrFore As Color, clrBack As Color)

        cell.Style.ForeColor = clrFore
        cell.Style.BackColor = clrBack

    End Sub

    Private Sub onSvcHostStatusChanged(serviceName As String, status As ServiceProcess.ServiceControllerStatus)

        If (Me.InvokeRequired) Then
            Me.BeginInvoke(New ServiceMonitor.StatusChangedDelegate(AddressOf onSvcHostStatusChanged), serviceName, status)
            Return
        End If


        If (serviceName = App.Configuration.ServiceNameHost) Then
            ' Reads the monitor's current status rather than the reported one. Only Running
            ' creates a client. Every other status tears the client down and resets the grid and
            ' labels.
            If (_HostCltSvcMonitor.CurrentStatus = ServiceProcess.ServiceControllerStatus.Running) Then
                _core = New CoreUIClientControl(App.Configuration.CoreEndpointName)
                AddHandler _core.ConnectionStatusChanged, AddressOf onConnectionStatusChanged
                ' These events are shared on CoreUICallbackHandler rather than on the client
                ' instance, so they must be removed explicitly when the client goes.
                AddHandler CoreUICallbackHandler.StationEvent, AddressOf onStationEvent
                AddHandler CoreUICallbackHandler.ServiceStateStateChanged, AddressOf onServiceStateStateChanged
                _core.Start()
                Me.mnuToolsEditStations.Enabled = True
                _SvcStatuses = _core.GetServiceStatuses()
            Else
                Me.mnuToolsEditStations.Enabled = False
                If (_core IsNot Nothing) Then
                    RemoveHandler _core.ConnectionStatusChanged, AddressOf onConnectionStatusChanged
                    RemoveHandler CoreUICallbackHandler.StationEvent, AddressOf onStationEvent
                    RemoveHandler CoreUICallbackHandler.ServiceStateStateChanged, AddressOf onServiceStateStateChanged
                End If
                ' Rows from the old client are cleared, so a new connection fills the grid again.
                Me.dgvStationStatus.Rows.Clear()

                updateCoreStatusBar(tsslCoreServiceStatus, "Monitoring Core Service", False)

                updateStatusBar(tsslGalriTecDBStatus, App.Configuration.GalriTecInitialCatalog, False)

                updateStatusBar(tsslCustomerDBStatus, App.Configuration.CustomerInitialCatalog, False)
                RenleTro.Threading.ThreadManager.ShutdownThreads(1000, _core)
                ' The stopped client is dropped, so the refresh timer leaves it alone.
                _core = Nothing
            End If
        End If

        AppLogger.LogMsg(LogLevel.INFO, "SvcMonitor Status changed", serviceName, status.ToString)

    End Sub

    Private Sub ForceDatabaseUpdateToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ForceDatabaseUpdateToolStripMenuItem.Click


    End Sub

    ''' <summary>
    ''' On connect, each service status is replayed through onServiceStateStateChanged, then every
    ''' station through stationEventUpdated, which adds any row that is missing. On disconnect, the
    ''' grid and all three labels reset to offline.
    ''' </summary>
    Private Sub onConnectionStatusChanged(sender As Object, isConnected As Boolean)

        If (Me.InvokeRequired) Then
            Me.BeginInvoke(New CoreUIClientControl.ConnectionStatusChangedDelegate(AddressOf onConnectionStatusChanged), sender, isConnected)
            Return
        End If

        updateCoreStatusBar(tsslCoreServiceStatus,
                            "Monitoring Core Service",
                            isConnected
                           )

        ' A change posted before the host stopped finds no client, and is shown as offline.
        If (isConnected AndAlso _core IsNot Nothing) Then
            Me.mnuToolsEditStations.Enabled = True

            Dim svcStatuses As List(Of ServiceStatus) = _core.GetServiceStatuses()

            If (svcStatuses IsNot Nothing) Then
                For Each svc As ServiceStatus In svcStatuses
                    onServiceStateStateChanged(svc)
                Next
            End If

            For Each fStation As StationInfo In _core.GetAllStations()
                stationEventUpdated(fStation)
            Next

        Else
            Me.mnuToolsEditStations.Enabled = False
            Me.dgvStationStatus.Rows.Clear()
            updateCoreStatusBar(tsslCoreServiceStatus, "Monitoring Core Service", False)

            updateStatusBar(tsslGalriTecDBStatus, App.Configuration.GalriTecInitialCatalog, False)

            updateStatusBar(tsslCustomerDBStatus, App.Configuration.CustomerInitialCatalog, False)
        End If

    End Sub

    Private Sub dgvStationStatus_CellContentDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvStationStatus.CellContentDoubleClick

        ' Only the IP-address column reacts.
        If (e.ColumnIndex = 2) Then
            Dim ipAddress = (dgvStationStatus.CurrentCell.Value.ToString)
            If (Regex.IsMatch(ipAddress, "^(?:" & VALID_IPV4_ADDRESS_REGEX_STRING & ")$")) Then
                Process.Start(App.Configuration.PathToTVNC, ipAddress & " -passwd ""<VNC_PASSWORD>"" -scale 100")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Mono's DataGridView never raises CellContentDoubleClick, only CellDoubleClick; there a
    ''' double click on a cell that holds a value stands for it.
    ''' </summary>
    Private Sub dgvStationStatus_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvStationStatus.CellDoubleClick
        ' The Mono.Runtime type exists only under Mono, so on .NET Framework the content event
        ' fires alone and nothing launches twice. Header clicks report -1 indexes and are skipped.
        If (Type.GetType("Mono.Runtime") IsNot Nothing AndAlso e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 AndAlso
            dgvStationStatus(e.ColumnIndex, e.RowIndex).Value IsNot Nothing) Then
            dgvStationStatus_CellContentDoubleClick(sender, e)
        End If
    End Sub

    Private Sub tmrStnStatRefsh_Tick(sender As Object, e As EventArgs) Handles tmrStnStatRefsh.Tick

        ' Returns at once while the host service is down. Otherwise every station is re-read on
        ' each tick, which keeps the uptime and status cells current.
        If (_core Is Nothing) Then Return

        For Each fStation As StationInfo In _core.GetAllStations()
            stationEventUpdated(fStation)
        Next

    End Sub

    Private Sub tsslCoreServiceStatus_Click(sender As Object, e As EventArgs) Handles tsslCoreServiceStatus.Click

    End Sub
End Class
