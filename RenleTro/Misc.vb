Imports System.Threading

Namespace RenleTro.Utility

    ''' <summary>
    ''' A thread-safe first-in first-out queue whose Dequeue waits for an item.
    ''' </summary>
    Public Class BlockingQueue(Of T)
        Private ReadOnly mItems As New Queue(Of T)

        Public Sub Enqueue(item As T)
            SyncLock mItems
                mItems.Enqueue(item)
                Monitor.Pulse(mItems)
            End SyncLock
        End Sub

        Public Function Dequeue(timeout_ms As Integer, ByRef item As T) As Boolean
            SyncLock mItems
                If mItems.Count = 0 AndAlso Not Monitor.Wait(mItems, timeout_ms) Then Return False
                If mItems.Count = 0 Then Return False
                item = mItems.Dequeue()
                Return True
            End SyncLock
        End Function
    End Class

    Public NotInheritable Class Misc
        ''' <summary>Replaces each character that a file name may not hold.</summary>
        Public Shared Function RemoveIllegalCharsInFileName(name As String, replacement As String) As String
            Dim sb As New Text.StringBuilder()
            For Each c In If(name, "")
                If Array.IndexOf(IO.Path.GetInvalidFileNameChars(), c) >= 0 Then sb.Append(replacement) Else sb.Append(c)
            Next
            Return sb.ToString()
        End Function
    End Class
End Namespace

Namespace RenleTro
    Public NotInheritable Class DesignerMode
        ''' <summary>True while the code runs inside a forms designer rather than as a program.</summary>
        Public Shared ReadOnly Property DesignModeActive As Boolean
            Get
                Return ComponentModel.LicenseManager.UsageMode = ComponentModel.LicenseUsageMode.Designtime
            End Get
        End Property
    End Class
End Namespace
