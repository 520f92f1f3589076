Imports System.Data.SqlClient

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the SQL Server stand-in on a fresh database and the core service under mono-service, the
''' way the README does, with the core's settings file pointing at the stand-in.
''' </summary>
Public Class CoreHost
    Implements IDisposable

    Public Const SqlPort As Integer = 14331
    Public Const ServiceName As String = "WoodTRACKVelvalinCoreTest"
    Public Shared ReadOnly LockFile As String = "/tmp/" & ServiceName & ".lock"
    Public Shared ReadOnly SettingsFile As String = "/usr/share/GalriTec/WoodTRACK Velvalin/WoodTRACK.Velvalin.Core.config"
    Public Shared ReadOnly Root As String = FindRoot()
    Public Shared ReadOnly BuildConfig As String = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory).Parent.Name
    Public Shared ReadOnly CoreBin As String = CopyCore()
    Public Shared ReadOnly EventLog As String = Path.Combine(Path.GetTempPath(), "woodtrack-test-eventlog")
    Public Const CorePort As Integer = 18731
    Public Const MonitorPort As Integer = 18732
    Public ReadOnly ConnectionString As String = $"Data Source=127.0.0.1,{SqlPort};Initial Catalog=WoodTRACK;User ID=sa;Password=StandIn#1;Pooling=false;Enlist=false"
    Private mSql As Process
    ''' <summary>The machine's own settings, put back when the tests are done.</summary>
    Private ReadOnly mSettingsBefore As String
    Private ReadOnly mDataFile As String = Path.Combine(Path.GetTempPath(), "woodtrack-test-" & Guid.NewGuid().ToString("N") & ".db")

    Public Sub New()
        Me.New(True)
    End Sub

    Friend Sub New(startCore As Boolean)
        mSettingsBefore = If(File.Exists(SettingsFile), File.ReadAllText(SettingsFile), Nothing)
        If Directory.Exists(EventLog) Then Directory.Delete(EventLog, True)
        WriteSettings(File.ReadAllText(Path.Combine(Root, "GalriTec.Velvalin.Core", "WoodTRACK.Velvalin.Core.config")).Replace("127.0.0.1,14330", "127.0.0.1," & SqlPort))
        ClearLock()
        Try
            StartSql()
            If startCore Then Me.StartCore()
        Catch
            ' Nothing disposes an instance whose constructor throws.
            MyClass.Dispose()
            Throw
        End Try
    End Sub

    Private Shared Function FindRoot() As String
        Dim dir = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until File.Exists(Path.Combine(dir.FullName, "Velvalin.sln"))
            dir = dir.Parent
        Loop
        Return dir.FullName
    End Function

    ''' <summary>
    ''' A copy of the built core whose configuration file moves both hosts to the test ports, so that
    ''' a core started from the README may run beside the tests.
    ''' </summary>
    Private Shared Function CopyCore() As String
        Dim source = Path.Combine(Root, "GalriTec.Velvalin.Core", "bin", BuildConfig, "net48")
        Dim target = Path.Combine(Path.GetTempPath(), "woodtrack-test-core")
        Directory.CreateDirectory(target)
        For Each file In Directory.GetFiles(source)
            IO.File.Copy(file, Path.Combine(target, Path.GetFileName(file)), True)
        Next
        Dim config = Path.Combine(target, "WoodTRACK.Velvalin.Core.exe.config")
        IO.File.WriteAllText(config, IO.File.ReadAllText(config).Replace(":8731/", ":" & CorePort & "/").Replace(":8732/", ":" & MonitorPort & "/"))
        Return target
    End Function

    Public Shared Sub WriteSettings(text As String)
        Directory.CreateDirectory(Path.GetDirectoryName(SettingsFile))
        File.WriteAllText(SettingsFile, text)
    End Sub

    Public Sub StartSql()
        Dim exe = Path.Combine(Root, "stubs", "SqlServerStandIn", "bin", BuildConfig, "net48", "SqlServerStandIn.exe")
        Dim schema = Path.Combine(Root, "GalriTec.Velvalin.Core", "Database", "WoodTRACK.sql")
        mSql = Process.Start(New ProcessStartInfo("mono", $"""{exe}"" {SqlPort} ""{schema}"" ""{mDataFile}""") With {.UseShellExecute = False})
        WaitForPort(SqlPort, True)
    End Sub

    Public Sub StopSql()
        mSql.Kill()
        mSql.WaitForExit()
        WaitForPort(SqlPort, False)
    End Sub

    ''' <summary>
    ''' Starts the core as the README does; returns once mono-service has started it, that is once
    ''' it catches SIGTERM, and both hosts listen. mono-service sets its SIGTERM handler only after
    ''' OnStart returns; a SIGTERM before that ends the process and leaves the lock file.
    ''' </summary>
    Public Sub StartCore()
        Dim info As New ProcessStartInfo("mono-service", $"-l:{LockFile} -d:""{CoreBin}"" WoodTRACK.Velvalin.Core.exe") With {.UseShellExecute = False}
        info.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & EventLog
        Process.Start(info).WaitForExit()
        WaitUntil(AddressOf CatchesSigTerm, "the core started")
        WaitForPort(CorePort, True)
        WaitForPort(MonitorPort, True)
    End Sub

    ''' <summary>Stops the core as the README does (SIGTERM to the PID in the lock file).</summary>
    Public Sub StopCore()
        Dim pid = CorePid()
        Process.Start("kill", pid).WaitForExit()
        WaitUntil(Function() Not Directory.Exists("/proc/" & pid), "the core's process ended", 30)
        WaitForPort(MonitorPort, False)
    End Sub

    ''' <summary>The PID in the lock file; "" while there is none.</summary>
    Private Shared Function CorePid() As String
        Try
            Return File.ReadAllText(LockFile).Trim()
        Catch ex As IOException
            Return ""
        End Try
    End Function

    ''' <summary>True once the core's process catches SIGTERM (signal 15: bit 14 of SigCgt).</summary>
    Private Shared Function CatchesSigTerm() As Boolean
        Try
            Dim caught = File.ReadAllLines($"/proc/{CorePid()}/status").Single(Function(l) l.StartsWith("SigCgt:")).Substring(7).Trim()
            Return (Convert.ToUInt64(caught, 16) And &H4000UL) <> 0
        Catch ex As IOException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ends a test core that did not stop and deletes the lock file, which a core that ends without
    ''' mono-service's cleanup leaves behind and which makes mono-service refuse every later start.
    ''' </summary>
    Private Shared Sub ClearLock()
        Dim pid = CorePid()
        If pid <> "" AndAlso File.Exists($"/proc/{pid}/cmdline") AndAlso File.ReadAllText($"/proc/{pid}/cmdline").Contains(LockFile) Then
            Process.Start("kill", "-9 " & pid).WaitForExit()
            WaitUntil(Function() Not Directory.Exists("/proc/" & pid), "the core's process killed")
        End If
        File.Delete(LockFile)
    End Sub

    ''' <summary>Every entry the core has written to its event log.</summary>
    Public Shared Function EventLogText() As String
        Return String.Join(vbLf, Directory.GetFiles(EventLog, "*.log", SearchOption.AllDirectories).Select(Function(f) File.ReadAllText(f).Replace(vbNullChar, "")))
    End Function

    ''' <summary>
    ''' Waits until a socket listens on the port, or none does, as /proc/net shows it. It opens no
    ''' connection: under Mono, one made and closed just before the core stops can end the core with
    ''' an unhandled exception from WCF's net.tcp session channel.
    ''' </summary>
    Public Shared Sub WaitForPort(port As Integer, listening As Boolean)
        Dim local = ":" & port.ToString("X4")
        WaitUntil(Function() {"/proc/net/tcp", "/proc/net/tcp6"}.SelectMany(AddressOf File.ReadLines).
                      Select(Function(l) l.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)).
                      Any(Function(f) f.Length > 3 AndAlso f(1).EndsWith(local) AndAlso f(3) = "0A") = listening,
                  $"port {port} listening={listening}")
    End Sub

    ''' <summary>Waits until the condition holds; throws once the seconds have passed.</summary>
    Public Shared Sub WaitUntil(condition As Func(Of Boolean), what As String, Optional seconds As Integer = 60)
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        Do Until condition()
            If DateTime.Now > deadline Then Throw New TimeoutException("not " & what)
            Threading.Thread.Sleep(200)
        Loop
    End Sub

    ''' <summary>Runs one statement on the stand-in; values go in as @p0, @p1, ...</summary>
    Public Function Sql(text As String, ParamArray values() As Object) As Integer
        Return CInt(Run(text, values, Function(cmd) cmd.ExecuteNonQuery()))
    End Function

    Public Function Scalar(text As String, ParamArray values() As Object) As Object
        Return Run(text, values, Function(cmd) cmd.ExecuteScalar())
    End Function

    Private Function Run(text As String, values() As Object, execute As Func(Of SqlCommand, Object)) As Object
        Using conn As New SqlConnection(ConnectionString), cmd As New SqlCommand(text, conn)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            conn.Open()
            Return execute(cmd)
        End Using
    End Function

    ''' <summary>A station row that already holds a token, as AuthenticateStation leaves it.</summary>
    Public Function SignedInStation(name As String) As String
        Dim token = Guid.NewGuid().ToString()
        Sql("INSERT INTO [KDM_MODU_MASTER] ([KDM_STATION], [KDM_LOC_TYPE], [KDM_DESC], [KDM_AKEY], [KDM_LKEY], [KDM_IPADDR], [KDM_AUTH_TOKEN], [KDM_TIMESTAMP]) VALUES (@p0, 'Scanner', @p1, @p2, 'LK', '127.0.0.1', @p3, @p4)",
            name, "Station " & name, "AK-" & name, token, DateTime.Now)
        Return token
    End Function

    Public Shared Function Binding() As NetTcpBinding
        Return New NetTcpBinding(SecurityMode.None)
    End Function

    ''' <summary>A monitor's connection to ICoreUIService; callbacks go to the given handler.</summary>
    Public Shared Function Monitor(callbacks As ICoreUIServiceEvents) As ICoreUIService
        Return New DuplexChannelFactory(Of ICoreUIService)(New InstanceContext(callbacks), Binding(), $"net.tcp://localhost:{MonitorPort}/WoodTRACKCoreUIService").CreateChannel()
    End Function

    ''' <summary>A station's connection to ICoreService.</summary>
    Public Shared Function Station() As ICoreService
        Return New DuplexChannelFactory(Of ICoreService)(New InstanceContext(New StationCallbacks()), Binding(), $"net.tcp://localhost:{CorePort}/WoodTRACKCoreService").CreateChannel()
    End Function

    ''' <summary>Ends a duplex channel; Close would wait 60 s on Mono.</summary>
    Public Shared Sub Abort(channel As Object)
        DirectCast(channel, ICommunicationObject).Abort()
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Try
            If File.Exists(LockFile) Then StopCore()
        Finally
            ClearLock()
            If mSql IsNot Nothing AndAlso Not mSql.HasExited Then StopSql()
            File.Delete(mDataFile)
            If mSettingsBefore Is Nothing Then File.Delete(SettingsFile) Else File.WriteAllText(SettingsFile, mSettingsBefore)
        End Try
    End Sub

    Private Class StationCallbacks
        Implements ICoreServiceEvents
    End Class
End Class

''' <summary>Records the callbacks a monitor receives.</summary>
Public Class MonitorCallbacks
    Implements ICoreUIServiceEvents

    Public ReadOnly Stations As New Concurrent.BlockingCollection(Of Tuple(Of StationEventType, StationInfo))
    Public ReadOnly States As New Concurrent.BlockingCollection(Of ServiceStatus)

    Public Sub StationChanged(EventType As StationEventType, StnInfo As StationInfo) Implements ICoreUIServiceEvents.StationChanged
        Stations.Add(Tuple.Create(EventType, StnInfo))
    End Sub

    Public Sub ServiceStateChanged(Status As ServiceStatus) Implements ICoreUIServiceEvents.ServiceStateChanged
        States.Add(Status)
    End Sub

    ''' <summary>Waits for a station callback that matches.</summary>
    Public Function WaitForStation(type As StationEventType, name As String, Optional condition As Func(Of StationInfo, Boolean) = Nothing, Optional seconds As Integer = 30) As StationInfo
        Dim item As Tuple(Of StationEventType, StationInfo) = Nothing
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        Do While Stations.TryTake(item, CInt(Math.Max(0, (deadline - DateTime.Now).TotalMilliseconds)))
            If item.Item1 = type AndAlso item.Item2.Name = name AndAlso (condition Is Nothing OrElse condition(item.Item2)) Then Return item.Item2
        Loop
        Throw New TimeoutException($"no {type} for {name}")
    End Function
End Class

<CollectionDefinition("core")>
Public Class CoreCollection
    Implements ICollectionFixture(Of CoreHost)
End Class
