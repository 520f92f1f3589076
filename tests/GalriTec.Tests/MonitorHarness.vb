Imports System.Threading
Imports System.Windows.Forms
Imports GalriTec.Velvalin.CoreUI

''' <summary>
''' The monitor's settings for the tests: it watches the test core and records the VNC viewer's
''' arguments. Written before the monitor's App reads them.
''' </summary>
Public NotInheritable Class MonitorSettings
    Public Shared ReadOnly Folder As String = "/usr/share/GalriTec/WoodTRACK Velvalin Monitor"
    Public Shared ReadOnly File As String = Path.Combine(Folder, "AppConfig.json")
    Public Shared ReadOnly ViewerArgs As String = Path.Combine(Path.GetTempPath(), "woodtrack-test-vnc.args")

    ''' <summary>
    ''' The viewer is a shell script that writes its arguments to ViewerArgs, so a test can read
    ''' what the monitor would pass to it; viewOrder is placed into the JSON unescaped, so it must
    ''' not contain quotes or backslashes.
    ''' </summary>
    Public Shared Sub Write(Optional viewOrder As String = "")
        Dim viewer = Path.Combine(Path.GetTempPath(), "woodtrack-test-vnc.sh")
        IO.File.WriteAllText(viewer, "#!/bin/sh" & vbLf & "echo ""$@"" > " & ViewerArgs & vbLf)
        ' Marks the script executable so the monitor can start it.
        Process.Start("chmod", "+x " & viewer).WaitForExit()
        Directory.CreateDirectory(Folder)
        IO.File.WriteAllText(File, "{""ServiceNameHost"": """ & CoreHost.ServiceName & """, ""PathToTVNC"": """ & viewer & """, ""StationViewOrder"": """ & viewOrder & """}")
    End Sub
End Class

''' <summary>
''' frmMain on a UI thread of its own, shown and run the way ControlApp runs its main form.
''' </summary>
Public Class MonitorWindow
    Implements IDisposable

    Public ReadOnly Form As frmMain
    Private ReadOnly mThread As Thread

    Public Sub New()
        Dim shown As New ManualResetEvent(False)
        Dim created As frmMain = Nothing
        mThread = New Thread(Sub()
                                 created = New frmMain()
                                 AddHandler created.Shown, Sub() shown.Set()
                                 ' Runs the message loop on this thread until the form closes.
                                 Application.Run(created)
                             End Sub)
        ' Windows Forms needs its UI thread in a single-threaded apartment.
        mThread.SetApartmentState(ApartmentState.STA)
        mThread.Start()
        ' Form is set only after Shown has fired, so created is already filled in when it is read.
        Assert.True(shown.WaitOne(30000), "the monitor's window did not open")
        Form = created
    End Sub

    ''' <summary>
    ''' Invoke runs the work on the form's UI thread and blocks until it returns, then casts the
    ''' result back to T.
    ''' </summary>
    Public Function Ui(Of T)(work As Func(Of T)) As T
        Return DirectCast(Form.Invoke(work), T)
    End Function

    Public Sub Ui(work As Action)
        Form.Invoke(work)
    End Sub

    ''' <summary>
    ''' Searches nested controls too; Single throws when no control or more than one has the name.
    ''' </summary>
    Public Function Find(Of T As Control)(name As String) As T
        Return DirectCast(Form.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>
    ''' Looks only at items one level below the top menus of MenuBar; unlike Status and Rows, it
    ''' does not move to the UI thread itself.
    ''' </summary>
    Public Function Menu(name As String) As ToolStripMenuItem
        Return Find(Of MenuStrip)("MenuBar").Items.OfType(Of ToolStripMenuItem)().
            SelectMany(Function(top) top.DropDownItems.OfType(Of ToolStripMenuItem)()).Single(Function(item) item.Name = name)
    End Function

    Public Function Status(name As String) As String
        Return Ui(Function() Find(Of StatusStrip)("StatusBar").Items(name).Text)
    End Function

    ''' <summary>The grid's rows as name|description|address|state.</summary>
    Public Function Rows() As List(Of String)
        ' Convert.ToString turns an empty cell into "", so cells "ST-1", "Planer", Nothing and
        ' "Online" give "ST-1|Planer||Online".
        Return Ui(Function() Find(Of DataGridView)("dgvStationStatus").Rows.Cast(Of DataGridViewRow)().
            Select(Function(r) String.Join("|", Enumerable.Range(0, 4).Select(Function(i) Convert.ToString(r.Cells(i).Value)))).ToList())
    End Function

    ''' <summary>Waits until the condition holds on the UI thread.</summary>
    Public Sub WaitFor(condition As Func(Of Boolean), what As String, Optional seconds As Integer = 40)
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        ' Checks the condition on the UI thread every 200 ms; on timeout the message also lists
        ' the grid's rows at that moment.
        Do Until Ui(condition)
            If DateTime.Now > deadline Then Throw New TimeoutException(what & "; rows: " & String.Join(" / ", Rows()))
            Thread.Sleep(200)
        Loop
    End Sub

    ''' <summary>Waits for a form the monitor opens (a dialog or a message box) and returns it.</summary>
    Public Shared Function WaitForForm(Of T As Form)(Optional condition As Func(Of T, Boolean) = Nothing) As T
        Dim deadline = DateTime.Now.AddSeconds(20)
        Do
            ' Skips forms that exist but are not yet shown; the loop checks at least once and
            ' polls every 200 ms for up to 20 s.
            Dim found = Application.OpenForms.Cast(Of Form)().OfType(Of T)().FirstOrDefault(Function(f) f.Visible AndAlso f.IsHandleCreated AndAlso (condition Is Nothing OrElse condition(f)))
            If found IsNot Nothing Then Return found
            Thread.Sleep(200)
        Loop While DateTime.Now < deadline
        Throw New TimeoutException("no window " & GetType(T).Name)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Closing the form ends Application.Run, which lets the thread finish.
            If mThread.IsAlive AndAlso Form.IsHandleCreated Then Ui(Sub() Form.Close())
        Catch ex As Exception When TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
            ' Closed already, by the test.
        End Try
        ' Waits up to 30 s for the UI thread to end and carries on without error if it has not.
        mThread.Join(30000)
    End Sub
End Class
