Imports System.IO

Namespace RenleTro.Logger

    ''' <summary>
    ''' Message levels, lowest first. Names that mean the same level share its value.
    ''' </summary>
    Public Enum LogLevel
        Trace = 0
        Diagnostic = 1
        Debug = 2
        Info = 3
        Init = 3
        Warn = 4
        Warning = 4
        Degraded = 4
        Err = 5
        [Error] = 5
        Severe = 6
        Critical = 7
        Fatal = 8
    End Enum

    ''' <summary>
    ''' A destination for log messages; it writes the messages at or above its level.
    ''' </summary>
    Public MustInherit Class LogWriter
        Public Property Level As LogLevel

        Protected Sub New(level As LogLevel)
            Me.Level = level
        End Sub

        Public MustOverride Sub Write(level As LogLevel, message As String)
    End Class

    ''' <summary>
    ''' The process-wide list of loggers. Every member is thread safe.
    ''' </summary>
    Public NotInheritable Class AppLogger
        Private Shared ReadOnly mLoggers As New List(Of LogWriter)

        Public Shared Sub Add(logger As LogWriter)
            SyncLock mLoggers
                mLoggers.Add(logger)
            End SyncLock
        End Sub

        Public Shared Sub Clear()
            SyncLock mLoggers
                mLoggers.Clear()
            End SyncLock
        End Sub

        ''' <summary>Passes the message to each logger whose level admits it.</summary>
        Public Shared Sub LogMsg(level As LogLevel, format As String, ParamArray args() As Object)
            Write(level, False, format, args)
        End Sub

        ''' <summary>Passes the message to every logger, whatever its level.</summary>
        Public Shared Sub LogMsgUncond(level As LogLevel, format As String, ParamArray args() As Object)
            Write(level, True, format, args)
        End Sub

        Private Shared Sub Write(level As LogLevel, always As Boolean, format As String, args() As Object)
            Dim targets As LogWriter()
            SyncLock mLoggers
                targets = mLoggers.Where(Function(l) always OrElse level >= l.Level).ToArray()
            End SyncLock
            If targets.Length = 0 Then Return
            Dim message As String
            Try
                message = If(args Is Nothing OrElse args.Length = 0, format, String.Format(format, args))
            Catch ex As FormatException
                ' A format that does not fit its arguments still logs the text and the arguments.
                message = format & " " & String.Join(" ", args.Select(Function(a) Convert.ToString(a)))
            End Try
            For Each target In targets
                Try
                    target.Write(level, message)
                Catch ex As Exception
                End Try
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Appends to "(entry program).log" in the program's folder under the common application data
    ''' folder (company\product, as the assembly names them).
    ''' </summary>
    Public Class FileLogger
        Inherits LogWriter

        Private ReadOnly mPath As String

        Public Sub New(level As LogLevel)
            MyBase.New(level)
            ' The program's assembly; the caller's where the host gives no entry assembly.
            Dim asm = If(Reflection.Assembly.GetEntryAssembly(), Reflection.Assembly.GetCallingAssembly())
            Dim company = asm.GetCustomAttributes(GetType(Reflection.AssemblyCompanyAttribute), False).Cast(Of Reflection.AssemblyCompanyAttribute).Select(Function(a) a.Company).FirstOrDefault()
            Dim product = asm.GetCustomAttributes(GetType(Reflection.AssemblyProductAttribute), False).Cast(Of Reflection.AssemblyProductAttribute).Select(Function(a) a.Product).FirstOrDefault()
            Dim folder = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            folder = Path.Combine(folder, RenleTro.Utility.Misc.RemoveIllegalCharsInFileName(If(company, ""), ""), RenleTro.Utility.Misc.RemoveIllegalCharsInFileName(If(product, ""), ""))
            Directory.CreateDirectory(folder)
            mPath = Path.Combine(folder, Path.GetFileNameWithoutExtension(asm.Location) & ".log")
        End Sub

        Public Overrides Sub Write(level As LogLevel, message As String)
            SyncLock Me
                File.AppendAllText(mPath, String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} [{1}] {2}{3}", DateTime.Now, level, message, Environment.NewLine))
            End SyncLock
        End Sub
    End Class

    ''' <summary>
    ''' Writes to the system event log under the given source and log name.
    ''' </summary>
    Public Class WindowsEventLogLogger
        Inherits LogWriter

        Private ReadOnly mSource As String

        Public Sub New(level As LogLevel, source As String, logName As String)
            MyBase.New(level)
            mSource = source
            Try
                If Not EventLog.SourceExists(source) Then EventLog.CreateEventSource(source, logName)
            Catch ex As Exception
                ' Without the right to create the source, entries still go to the existing log.
            End Try
        End Sub

        Public Overrides Sub Write(level As LogLevel, message As String)
            Dim entryType = If(level >= LogLevel.Err, EventLogEntryType.Error, If(level >= LogLevel.Warn, EventLogEntryType.Warning, EventLogEntryType.Information))
            EventLog.WriteEntry(mSource, message, entryType)
        End Sub
    End Class

End Namespace
