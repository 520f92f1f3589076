Imports Westwind.Utilities.Configuration

''' <summary>
''' The monitor's settings, kept as JSON in AppConfig.json in the user configuration folder. A new
''' instance holds the defaults until Initialize reads the file (and writes it when missing).
''' </summary>
Public Class AppConfig
    Inherits AppConfiguration

    ''' <summary>The client endpoint's name in App.config.</summary>
    Public Property CoreEndpointName As String = "WoodTRACKCoreUIService"
    ''' <summary>The core's ServiceStatus.ServiceName of each database (its ServiceNameGalriTecCore and ServiceNameWCFDriver settings).</summary>
    Public Property GalriTecCatalog As String = "GalriTec_Evermark"
    Public Property CustomerCatalog As String = "GalriTec_CustomerDataBase"
    ''' <summary>The names the status bar shows for the two databases.</summary>
    Public Property GalriTecInitialCatalog As String = "WoodTRACK"
    Public Property CustomerInitialCatalog As String = "Customer"
    Public Property VerboseLogging As Boolean = False
    ''' <summary>The core's service name; under Mono, mono-service's lock file is /tmp/&lt;name&gt;.lock.</summary>
    Public Property ServiceNameHost As String = "WoodTRACKVelvalinCore"
    ''' <summary>Station names, comma-separated, in the order the grid shows them first.</summary>
    Public Property StationViewOrder As String = ""
    Public Property PathToTVNC As String = "/usr/bin/ssvncviewer"
    Public Property Bounds As Rectangle = Rectangle.Empty
    Public Property WindowState As FormWindowState = FormWindowState.Normal
    Public Property KeepWindowOnTop As Boolean = False
    Public Property MinimizeToSysTray As Boolean = False

    Protected Overrides Function OnCreateDefaultProvider(sectionName As String, configData As Object) As IConfigurationProvider
        Dim folder = GlobalFunctions.GetUserConfigurationFolder()
        If Not IO.Directory.Exists(folder) Then IO.Directory.CreateDirectory(folder)
        Return New StrictJsonProvider() With {
            .JsonConfigurationFile = IO.Path.Combine(folder, "AppConfig.json")
        }
    End Function

    ''' <summary>
    ''' Westwind's JSON provider overwrites a file it cannot read with the defaults. This one fails
    ''' instead, so Initialize throws and App renames the bad file aside.
    ''' </summary>
    Private Class StrictJsonProvider
        Inherits JsonFileConfigurationProvider(Of AppConfig)

        Public Overrides Function Read(config As AppConfiguration) As Boolean
            If IO.File.Exists(JsonConfigurationFile) Then
                Try
                    If Newtonsoft.Json.JsonConvert.DeserializeObject(Of AppConfig)(IO.File.ReadAllText(JsonConfigurationFile)) Is Nothing Then
                        Throw New FormatException("The file is empty.")
                    End If
                Catch ex As Exception
                    ErrorMessage = $"The settings file {JsonConfigurationFile} cannot be read: {ex.Message}"
                    Return False
                End Try
            End If
            Return MyBase.Read(config)
        End Function
    End Class
End Class
