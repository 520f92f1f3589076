''' <summary>
''' Shows the application's title, version, copyright, company and description.
''' </summary>
Public Class AboutBox

    ''' <summary>
    ''' Every text is read from the assembly's attributes through My.Application.Info, so changing
    ''' it means editing those attributes, not this form.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        App.AppIcons.SetFormIcon(Me)
        With My.Application.Info
            Text = "About " & .Title
            lblTitle.Text = .Title
            lblVersion.Text = "Version " & .Version.ToString()
            lblCopyright.Text = .Copyright
            lblCompany.Text = .CompanyName
            txtDescription.Text = .Description
        End With
    End Sub

    ''' <summary>
    ''' Close ends only this dialog.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Close()
    End Sub
End Class
