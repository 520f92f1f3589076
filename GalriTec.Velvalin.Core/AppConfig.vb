' Loads the application's settings from a config file kept in the machine-wide application-data
' folder, using the Westwind configuration library. AppConfig holds the settings and their
' defaults, and points the library at the file and section it should read. The shared constructor
' of App builds the single settings object the rest of the code reads through App.Configuration,
' and sets aside an unreadable file so the program can start with defaults. GlobalFunctions works
' out the folder path and builds SQL Server connection strings from the stored settings.
Imports RenleTro
Imports Westwind.Utilities.Configuration

''' <summary>
''' Each public property is a setting the provider reads from and writes to the file; the constants
''' give its value when the file has none.
''' </summary>
Public Class AppConfig
    Inherits AppConfiguration

    ''' <summary>
    ''' ConfigFileName is built from this value, so changing it changes which settings file is read,
    ''' and settings saved under the old name are no longer found.
    ''' </summary>
    Friend Const MyAssemblyName As String = "WoodTRACK.Velvalin.Core"

    Private Const DefaultVerboseLoggingEnabled As Boolean = False

    ''' <summary>
    ''' Ages in days; DBPurgeManager only schedules an ObservationLog purge when
    ''' ObservationLogPurgeDays is above 30, so the default of 180 enables it.
    ''' </summary>
    Private Const DefaultPortalObservationsPurgeDays As Integer = 180
    Private Const DefaultObservationLogPurgeDays As Integer = 180

    Private Const DefaultSQLWoodTRACKDataSource As String = "dbserver.example\SQLEXPRESS"
    Private Const DefaultSQLWoodTRACKInitialCatalog As String = "WoodTRACK_Velvalin_Test"
    ''' <summary>
    ''' With integrated security on, CreateSQLConnectionString does not use the user and password
    ''' values.
    ''' </summary>
    Private Const DefaultSQLWoodTRACKIntegratedSecurity As Boolean = True
    Private Const DefaultSQLWoodTRACKUser As String = ""
    Private Const DefaultSQLWoodTRACKPassword As String = ""

    Private Const DefaultSQLCustomerDataSource As String = ""
    Private Const DefaultSQLCustomerInitialCatalog As String = ""
    Private Const DefaultSQLCustomerIntegratedSecurity As Boolean = True
    Private Const DefaultSQLCustomerUser As String = ""
    Private Const DefaultSQLCustomerPassword As String = ""

    Public Property VerboseLoggingEnabled As Boolean

    Public Property PortalObservationsPurgeDays As Integer
    Public Property ObservationLogPurgeDays As Integer

    Public Property SQLWoodTRACKDataSource As String
    Public Property SQLWoodTRACKInitialCatalog As String
    Public Property SQLWoodTRACKIntegratedSecurity As Boolean

    Public Property SQLWoodTRACKUser As String
    Public Property SQLWoodTRACKPassword As String


    Public Property SQLCustomerDataSource As String
    Public Property SQLCustomerInitialCatalog As String
    Public Property SQLCustomerIntegratedSecurity As Boolean

    Public Property SQLCustomerUser As String
    Public Property SQLCustomerPassword As String

    ''' <summary>
    ''' Restores every setting to its constant default; values loaded from the file replace these
    ''' afterwards.
    ''' </summary>
    Public Sub SetDefaults()
        PortalObservationsPurgeDays = DefaultPortalObservationsPurgeDays
        ObservationLogPurgeDays = DefaultObservationLogPurgeDays

        SQLWoodTRACKDataSource = DefaultSQLWoodTRACKDataSource
        SQLWoodTRACKInitialCatalog = DefaultSQLWoodTRACKInitialCatalog
        SQLWoodTRACKIntegratedSecurity = DefaultSQLWoodTRACKIntegratedSecurity
        SQLWoodTRACKUser = DefaultSQLWoodTRACKUser
        SQLWoodTRACKPassword = DefaultSQLWoodTRACKPassword

        SQLCustomerDataSource = DefaultSQLCustomerDataSource
        SQLCustomerInitialCatalog = DefaultSQLCustomerInitialCatalog
        SQLCustomerIntegratedSecurity = DefaultSQLCustomerIntegratedSecurity
        SQLCustomerUser = DefaultSQLCustomerUser
        SQLCustomerPassword = DefaultSQLCustomerPassword

        VerboseLoggingEnabled = DefaultVerboseLoggingEnabled
    End Sub

    Public Sub New()
        ' Runs before Initialize, so any setting missing from the file keeps its default instead
        ' of the type's zero or Nothing.
        SetDefaults()
    End Sub

    ''' <summary>
    ''' The library calls this during Initialize to decide where settings are stored: the named
    ''' section of ConfigFileName inside CommonApplicationDataDirectory.
    ''' </summary>
    Protected Overrides Function OnCreateDefaultProvider(sectionName As String, configData As Object) As IConfigurationProvider
        Dim dataPath = GlobalFunctions.CommonApplicationDataDirectory
        ' The folder is created first because it may not exist on a fresh machine.
        If Not IO.Directory.Exists(dataPath) Then IO.Directory.CreateDirectory(dataPath)

        Return New ConfigurationFileConfigurationProvider(Of AppConfig)() With {
            .ConfigurationSection = sectionName,
            .ConfigurationFile = IO.Path.Combine(dataPath, ConfigFileName),
            .EncryptionKey = "Ephed2imp",
            .PropertiesToEncrypt = ""
        }
    End Function

End Class

''' <summary>
''' Holds the one shared settings object and builds it the first time App is used.
''' </summary>
Public Class [App]
    Public Shared Configuration As AppConfig

    Shared Sub New()
        ' In the designer, loading is skipped and Configuration stays Nothing.
        If Not DesignerMode.DesignModeActive Then
            Configuration = New AppConfig()
            Try
                Configuration.Initialize()
            Catch ex As Exception
                ' On a load failure, the provider still holds the path it tried to read. The file
                ' is renamed before a fresh AppConfig is initialized, so the second attempt does
                ' not read the same bad file again.
                Dim failedConfig = DirectCast(Configuration.Provider, ConfigurationFileConfigurationProvider(Of AppConfig)).ConfigurationFile
                ' The suffix is a timestamp down to milliseconds, so repeated failures produce
                ' distinct backup names.
                Dim movedFileName = IO.Path.Combine(IO.Path.GetDirectoryName(failedConfig), $"{ConfigFileName}.bad_{Now.ToString("yyyyMMddHHmmssfff")}")
                IO.File.Move(failedConfig, movedFileName)
                Configuration = New AppConfig()
                Configuration.Initialize()
                ' Logged after recovery, so the message records the original exception.
                RenleTro.Logger.AppLogger.LogMsgUncond(Logger.LogLevel.Fatal, "Failed to load configuration file. Creating default configuration. Error: ""{0}"".", ex)
            End Try
        End If
    End Sub

End Class

Friend Module GlobalFunctions
    ''' <summary>The settings file's name in the application-data folder.</summary>
    Friend Const ConfigFileName As String = AppConfig.MyAssemblyName & ".config"

    Friend Function CommonApplicationDataDirectory() As String
        ' Static keeps the computed path, so the folder lookup runs only on the first call.
        Static appData As String = Nothing
        If appData Is Nothing Then
            appData = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            ' Trim removes invalid path characters only from the ends of the company and product
            ' names, not from their middles.
            appData = IO.Path.Combine(appData, My.Application.Info.CompanyName.Trim(IO.Path.GetInvalidPathChars))
            appData = IO.Path.Combine(appData, My.Application.Info.ProductName.Trim(IO.Path.GetInvalidPathChars))
        End If
        Return appData
    End Function
    Friend Function CreateSQLWoodTRACKConnectionString() As String
        Return CreateSQLConnectionString(App.Configuration.SQLWoodTRACKDataSource, App.Configuration.SQLWoodTRACKInitialCatalog,
                                        App.Configuration.SQLWoodTRACKIntegratedSecurity, App.Configuration.SQLWoodTRACKUser, App.Configuration.SQLWoodTRACKPassword)
    End Function
    Friend Function CreateSQLCustomerConnectionString() As String
        Return CreateSQLConnectionString(App.Configuration.SQLCustomerDataSource, App.Configuration.SQLCustomerInitialCatalog,
                                        App.Configuration.SQLCustomerIntegratedSecurity, App.Configuration.SQLCustomerUser, App.Configuration.SQLCustomerPassword)
    End Function
    Private Function CreateSQLConnectionString(dataSource As String, initialCatalog As String, integratedSecurity As Boolean, user As String, password As String) As String
        Dim sqlBuilder As New SqlClient.SqlConnectionStringBuilder
        With sqlBuilder
            .ApplicationName = My.Application.Info.ProductName
            ' A connection attempt gives up after 5 seconds.
            .ConnectTimeout = 5
            .DataSource = dataSource
            .InitialCatalog = initialCatalog
            ' With integrated security, the Windows identity is used; otherwise a SQL login is
            ' built from the user and password.
            If integratedSecurity Then
                .IntegratedSecurity = True
            Else
                .IntegratedSecurity = False
                .UserID = user
                .Password = password
            End If
        End With

        Return sqlBuilder.ConnectionString
    End Function
End Module
