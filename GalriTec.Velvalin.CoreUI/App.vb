' Holds the shared application settings and a cached form icon. The shared constructor runs once,
' before the first use of App. It creates and initializes AppConfig. If that throws, it renames
' the current JSON settings file aside, builds a fresh AppConfig and logs the exception. AppIcons
' loads the embedded icon on its first request and gives every form that same instance.
Option Strict On
Option Explicit On
Option Infer Off
Public Class App
    Public Shared Configuration As AppConfig

    Shared Sub New()
        ' reads the user settings.

        Configuration = New AppConfig()
        Try
            Configuration.Initialize()
        Catch ex As Exception
            Dim strSourceFile As String
            ' The cast needs the provider to be the JSON file provider; any other provider makes
            ' this line throw inside the Catch.
            strSourceFile = CType(Configuration.Provider, Westwind.Utilities.Configuration.JsonFileConfigurationProvider(Of AppConfig)).JsonConfigurationFile
            Dim strFN As String = String.Format("{0}-{1}.baj", "AppConfig", Now.ToString("yyyyMMddHHmmss"))
            Dim strTargetFile As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(strSourceFile), strFN)
            ' The bad file is moved into the same folder as AppConfig-yyyyMMddHHmmss.baj, so the
            ' next Initialize starts without it.
            System.IO.File.Move(strSourceFile, strTargetFile)
            Configuration = New AppConfig()
            ' This retry is outside the Try, so a second failure escapes the shared constructor as
            ' a TypeInitializationException.
            Configuration.Initialize()
            RenleTro.Logger.AppLogger.LogMsgUncond(RenleTro.Logger.LogLevel.DEBUG, "AppConfig exception: {0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The application icon (AppIcon.ico, embedded), loaded once and given to each form.
    ''' </summary>
    Public NotInheritable Class AppIcons
        Private Shared mAppIcon As Icon

        Public Shared Sub SetFormIcon(form As Form)
            ' Loaded only on the first call, so the resource stream is read once.
            If mAppIcon Is Nothing Then
                Using stream As IO.Stream = GetType(App).Assembly.GetManifestResourceStream("AppIcon.ico")
                    mAppIcon = New Icon(stream)
                End Using
            End If
            form.Icon = mAppIcon
        End Sub
    End Class

End Class
