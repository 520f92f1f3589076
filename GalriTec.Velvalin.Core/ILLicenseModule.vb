''' <summary>
''' Has no members beyond an empty constructor, so creating one does nothing.
''' </summary>
Friend Class ILLicenseModule
    Public Sub New()
    End Sub
End Class
