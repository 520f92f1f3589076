' Periodically deletes old ObservationLog rows on its own worker thread. ThreadMain waits on three
' events: shutdown, a settings reload, and a purge request raised by a one-shot timer. InitManager
' arms the timer to fire once after one minute. Each purge then rearms it for the next 03:00. The
' purge removes rows in batches inside a single transaction.
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Timers
Imports RenleTro
Imports RenleTro.Data
Imports RenleTro.Logger
Imports RenleTro.Threading

Public Class DBPurgeManager
    Inherits ThreadManager


    Private PurgeTimer As System.Timers.Timer
    Private inPurge As Boolean = False

    Private PurgeThreadDone As ManualResetEvent

    ''' <summary>
    ''' Signalled from other threads and consumed by WaitAny in ThreadMain, so all purge and reload
    ''' work runs on the manager's own thread.
    ''' </summary>
    Private ReloadEvent As AutoResetEvent = New AutoResetEvent(False)
    Private PerformPurgeEvent As AutoResetEvent = New AutoResetEvent(False)

    Private purgeTables As SortedList(Of String, Integer) = New SortedList(Of String, Integer)

    Const DeleteSqlCmd = "DELETE TOP (@batch) ObservationLog WHERE ObservationTime < @purgeDate SELECT @rowCnt=@@ROWCOUNT"

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "DB Purge Manager"
        End Get
    End Property

    Protected Overrides Sub ThreadMain()

        InitManager()

        ' The array order decides priority: WaitAny returns the lowest signalled index, so
        ' shutdown beats reload, and reload beats purge.
        Dim AllHandles(2) As WaitHandle
        AllHandles(0) = ShutdownEvent
        AllHandles(1) = ReloadEvent
        AllHandles(2) = PerformPurgeEvent

        Dim WaitRes As Integer = WaitHandle.WaitTimeout

        While True
            If ShutdownEvent.WaitOne(0, False) Then Exit While

            WaitRes = WaitHandle.WaitAny(AllHandles)

            ' A shutdown returns to the loop's top check instead of leaving the loop here.
            If WaitRes = 0 Then Continue While
            If WaitRes = 1 Then
                ReloadSettings()
            ElseIf WaitRes = 2 Then
                DoPurge()
            End If
        End While
        ShutdownManager()
    End Sub

    Protected Sub InitManager()
        AppLogger.LogMsgUncond(Logger.LogLevel.Init, "Initializing DB Purge Manager")

        ReloadSettings()

        ' Starts signalled, so shutting down before any purge has run does not block.
        PurgeThreadDone = New ManualResetEvent(True)
        PurgeTimer = New Timers.Timer(60000)
        ' One-shot: DoPurge sets a new interval and re-enables the timer after each run.
        PurgeTimer.AutoReset = False
        AddHandler PurgeTimer.Elapsed, AddressOf PurgeTimer_Elapsed
        PurgeTimer.Enabled = True
    End Sub

    Protected Sub ShutdownManager()
        AppLogger.LogMsgUncond(Logger.LogLevel.Init, "Shutting down PortalObservations Purge Manager")

        PurgeThreadDone.WaitOne()

    End Sub

    Private Sub ReloadSettings()
        purgeTables.Clear()

        ' 30 days or fewer means no table is listed, and DoPurge only reschedules. The delete
        ' statement always targets ObservationLog; the list key is not used in the SQL.
        If App.Configuration.ObservationLogPurgeDays > 30 Then
            purgeTables.Add("ObservationLog", App.Configuration.ObservationLogPurgeDays)
        End If
    End Sub

    Private Sub DoPurge()
        If ShutdownEvent.WaitOne(0) Then Return

        PurgeThreadDone.Reset()
        inPurge = True

        ' PurgeTable closes this connection when it finishes, so each later entry reopens it.
        Using conn As New SqlConnection(GlobalFunctions.CreateSQLWoodTRACKConnectionString())
            For Each entry In purgeTables
                ' The cutoff is the number of days before now, so with 180, rows older than 180
                ' days are deleted.
                PurgeTable(conn, DeleteSqlCmd, 1000, Now.AddDays(-entry.Value))
            Next
        End Using

        Dim nextPurge As DateTime = DateTime.Now

        ' The next run is at 03:00. At 14:00 that is tomorrow, about 46,800,000 ms away; at 02:00
        ' it is today, 3,600,000 ms away. At exactly 03:00 the run moves to tomorrow.
        If DateTime.Now.TimeOfDay.CompareTo(New TimeSpan(3, 0, 0)) >= 0 Then
            nextPurge = DateTime.Now.AddDays(1).Date.AddHours(3)
        Else
            nextPurge = DateTime.Now.Date.AddHours(3)
        End If

        PurgeTimer.Interval = nextPurge.Subtract(DateTime.Now).TotalMilliseconds
        PurgeTimer.Enabled = True

        PurgeThreadDone.Set()
        inPurge = False

    End Sub

    Private Sub PurgeTimer_Elapsed(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)
        PerformPurgeEvent.Set()
    End Sub

    ''' <summary>
    ''' Returns True only after every batch is committed; errors are logged, not thrown.
    ''' </summary>
    Public Shared Function PurgeTable(ByVal Source As IDbConnection, ByVal DeleteSqlCmd As String, ByVal BatchCount As Integer, ByVal PurgeDate As DateTime) As Boolean

        PurgeTable = False
        Try
            If Source.State = ConnectionState.Closed Then
                Source.Open()
            End If

            Dim SourceCommand = Source.CreateCommand()
            SourceCommand.CommandText = DeleteSqlCmd
            Dim batchparam = SourceCommand.CreateParameter()
            batchparam.ParameterName = "@batch"
            batchparam.Value = BatchCount
            Dim dateparam = SourceCommand.CreateParameter()
            dateparam.ParameterName = "@purgeDate"
            dateparam.DbType = DbType.DateTime
            dateparam.Value = PurgeDate

            Dim rowcount = SourceCommand.CreateParameter()
            rowcount.ParameterName = "@rowCnt"
            rowcount.Direction = ParameterDirection.Output
            rowcount.Value = BatchCount

            SourceCommand.Parameters.Add(batchparam)
            SourceCommand.Parameters.Add(dateparam)
            SourceCommand.Parameters.Add(rowcount)

            ' Set equal to BatchCount so the loop runs at least once.
            Dim cnt = BatchCount

            ' All batches share one transaction, so a failure in any batch rolls back every row
            ' deleted in this call.
            Dim trans As IDbTransaction = Source.BeginTransaction()
            Try
                SourceCommand.Transaction = trans
                ' Keeps deleting while a full batch came back: with 2,500 old rows and a batch of
                ' 1,000, the loop deletes 1,000, 1,000, then 500, and stops.
                While BatchCount = cnt
                    SourceCommand.ExecuteNonQuery()
                    cnt = SqlConnectionManager.GetIntegerValue(DirectCast(SourceCommand.Parameters("@rowCnt"), IDbDataParameter).Value, 0)
                End While
                trans.Commit()
                PurgeTable = True
            Catch ex As Exception
                AppLogger.LogMsg(Logger.LogLevel.Fatal, "Error deleting records.{0}", ex)
                Try
                    trans.Rollback()
                Catch ex2 As Exception
                    AppLogger.LogMsg(Logger.LogLevel.Fatal, "Error deleting records.{0}", ex2)
                End Try
            End Try
        Catch ex As Exception
            AppLogger.LogMsg(Logger.LogLevel.Fatal, "Error deleting records.{0}", ex)
        Finally
            ' Runs on every path, including failures, so the caller gets the connection back
            ' closed.
            Source.Close()
        End Try
    End Function


End Class
