' Stand-in for the licensing library's CryptoLicense, which no registry here serves. It always
' refuses: it validates nothing, and its machine code is a fresh random value on every use, so no
' stored activation key can ever equal it.
Namespace LogicNP.CryptoLicensing

    Public Class CryptoLicense
        Public Sub New(licenseCode As String, validationKey As String)
        End Sub

        Public ReadOnly Property MachineCodeAsString As String
            Get
                Return "REFUSED-" & Guid.NewGuid().ToString("N")
            End Get
        End Property
    End Class

End Namespace
