' Starts the Windows Forms program through the Visual Basic application framework. Main creates
' the single ControlApp and keeps it in _thisApp for Instance and UnlockApp, then Run drives the
' framework. During Run the framework calls OnInitialize, then OnCreateMainForm to build frmMain.
' Only one instance may run, and the program ends when the main form closes. An unhandled
' exception is first shown to the user, and then the base handling runs.
Imports Microsoft.VisualBasic.ApplicationServices
Class ControlApp
    Inherits Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase

    Public Shared Sub Main(ByVal args() As String)
        _thisApp = New ControlApp()
        _thisApp.Run(args)
    End Sub

    ''' <summary>
    ''' True in a Debug build.
    ''' </summary>
#If DEBUG Then
    Public Shared ReadOnly IsDevelopment As Boolean = True
#Else
    Public Shared ReadOnly IsDevelopment As Boolean = False
#End If

    Public Shared ReadOnly Property Instance As ControlApp
        Get
            Return _thisApp
        End Get
    End Property

    Public Shared Sub UnlockApp()
        If (_thisApp.SplashScreen IsNot Nothing) Then
            If _thisApp.SplashScreen.InvokeRequired Then
                ' When called from another thread, it re-invokes itself on the splash screen's own
                ' thread, where InvokeRequired is False and Close runs.
                _thisApp.SplashScreen.Invoke(New MethodInvoker(AddressOf UnlockApp))
            Else
                _thisApp.SplashScreen.Close()
            End If
        End If
    End Sub

    Public Sub New()
        MyBase.New(AuthenticationMode.Windows)
        EnableVisualStyles = True
        IsSingleInstance = True

        SaveMySettingsOnExit = True
        ShutDownStyle = ShutdownMode.AfterMainFormCloses
    End Sub

    Public Shared Function Is64BitProcess() As Boolean
        ' A pointer is 8 bytes in a 64-bit process and 4 bytes in a 32-bit one.
        Return (IntPtr.Size = 8)
    End Function

    Protected Overrides Sub OnCreateMainForm()
        MainForm = New frmMain
    End Sub

    ''' <summary>
    ''' Creates no splash screen, so while SplashScreen stays Nothing, UnlockApp returns without
    ''' acting.
    ''' </summary>
    Protected Overrides Sub OnCreateSplashScreen()

    End Sub

    Protected Overrides Function OnInitialize(commandLineArgs As System.Collections.ObjectModel.ReadOnlyCollection(Of String)) As Boolean
        Threading.Thread.CurrentThread.Name = "App-MainThread"
        ' Affinity mask 1 sets only bit 0, which restricts the whole process to the first logical
        ' processor.
        Process.GetCurrentProcess.ProcessorAffinity = New IntPtr(1)
        Return MyBase.OnInitialize(commandLineArgs)
    End Function

    Protected Overrides Function OnStartup(e As ApplicationServices.StartupEventArgs) As Boolean
        Return MyBase.OnStartup(e)
    End Function

    ''' <summary>
    ''' Displays the exception to the user.
    ''' </summary>
    Protected Overrides Function OnUnhandledException(e As ApplicationServices.UnhandledExceptionEventArgs) As Boolean
        System.Windows.Forms.MessageBox.Show("Error: " & e.Exception.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Return MyBase.OnUnhandledException(e)
    End Function

    Private Shared _thisApp As ControlApp
End Class
