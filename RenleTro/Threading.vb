Imports System.ServiceProcess
Imports System.Threading

Namespace RenleTro.Threading

    ''' <summary>
    ''' Runs ThreadMain on a thread of its own, named Name. Shutdown sets ShutdownEvent, which
    ''' ThreadMain watches.
    ''' </summary>
    Public MustInherit Class ThreadManager
        Private mThread As Thread
        Private ReadOnly mShutdownEvent As New ManualResetEvent(False)

        Public MustOverride ReadOnly Property Name As String

        Protected MustOverride Sub ThreadMain()

        Protected ReadOnly Property ShutdownEvent As ManualResetEvent
            Get
                Return mShutdownEvent
            End Get
        End Property

        Public ReadOnly Property IsRunning As Boolean
            Get
                Return mThread IsNot Nothing AndAlso mThread.IsAlive
            End Get
        End Property

        Public Sub Start()
            mShutdownEvent.Reset()
            mThread = New Thread(AddressOf Run) With {.Name = Name, .IsBackground = True}
            mThread.Start()
        End Sub

        Private Sub Run()
            Try
                ThreadMain()
            Catch ex As Exception
                RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.Error, "{0}: thread ended by an exception: {1}", Name, ex)
            End Try
        End Sub

        Public Sub Shutdown()
            mShutdownEvent.Set()
        End Sub

        ''' <summary>True when the thread has ended within the time (-1 waits for ever).</summary>
        Public Function WaitForShutdown(timeout_ms As Integer) As Boolean
            If mThread Is Nothing Then Return True
            Return mThread.Join(timeout_ms)
        End Function

        Public Function ShutdownWithWait(timeout_ms As Integer) As Boolean
            Shutdown()
            Return WaitForShutdown(timeout_ms)
        End Function

        ''' <summary>
        ''' Signals every manager given, then waits for them all within the one time limit. Nothing
        ''' entries are passed over.
        ''' </summary>
        Public Shared Sub ShutdownThreads(timeout_ms As Integer, ParamArray managers() As ThreadManager)
            Dim running = managers.Where(Function(m) m IsNot Nothing).ToList()
            running.ForEach(Sub(m) m.Shutdown())
            Dim deadline = DateTime.Now.AddMilliseconds(timeout_ms)
            For Each m In running
                m.WaitForShutdown(CInt(Math.Max(0, (deadline - DateTime.Now).TotalMilliseconds)))
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Polls the state of a named service and raises StatusChanged when it changes. Where the
    ''' platform has no service control manager (Mono on Linux), the service counts as Running while
    ''' the process whose id mono-service wrote to its lock file (temp folder, "name.lock") is alive.
    ''' </summary>
    Public Class ServiceMonitor
        Inherits ThreadManager

        Private Const POLL_INTERVAL_MSECS As Integer = 2000

        Public Delegate Sub StatusChangedDelegate(serviceName As String, status As ServiceControllerStatus)
        Public Event StatusChanged As StatusChangedDelegate

        Private ReadOnly mServiceName As String
        Private mCurrentStatus As ServiceControllerStatus = ServiceControllerStatus.Stopped

        Public Sub New(serviceName As String)
            mServiceName = serviceName
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "ServiceMonitor " & mServiceName
            End Get
        End Property

        Public ReadOnly Property CurrentStatus As ServiceControllerStatus
            Get
                Return mCurrentStatus
            End Get
        End Property

        Protected Overrides Sub ThreadMain()
            Dim first = True
            Do
                Dim status = QueryStatus()
                If first OrElse status <> mCurrentStatus Then
                    first = False
                    mCurrentStatus = status
                    RaiseEvent StatusChanged(mServiceName, status)
                End If
            Loop Until ShutdownEvent.WaitOne(POLL_INTERVAL_MSECS)
        End Sub

        Private Function QueryStatus() As ServiceControllerStatus
            Try
                Using controller As New ServiceController(mServiceName)
                    Return controller.Status
                End Using
            Catch ex As NotImplementedException
                Return LockFileStatus()
            Catch ex As InvalidOperationException
                Return ServiceControllerStatus.Stopped
            End Try
        End Function

        Private Function LockFileStatus() As ServiceControllerStatus
            Dim pid As Integer
            Try
                Dim lockFile = IO.Path.Combine(IO.Path.GetTempPath(), mServiceName & ".lock")
                If Integer.TryParse(IO.File.ReadAllText(lockFile).Trim(), pid) AndAlso Not Process.GetProcessById(pid).HasExited Then
                    Return ServiceControllerStatus.Running
                End If
            Catch ex As Exception
                ' No lock file, or no process with that id.
            End Try
            Return ServiceControllerStatus.Stopped
        End Function
    End Class

End Namespace
