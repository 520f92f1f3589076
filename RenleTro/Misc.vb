Namespace RenleTro.Utility

    ''' <summary>
    ''' The type of SystemManager's event queue, which nothing in the program fills yet.
    ''' </summary>
    Public Class BlockingQueue(Of T)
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
