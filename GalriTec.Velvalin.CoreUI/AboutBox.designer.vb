<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AboutBox
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        lblTitle = New Label()
        lblVersion = New Label()
        lblCopyright = New Label()
        lblCompany = New Label()
        txtDescription = New TextBox()
        btnOK = New Button()
        SuspendLayout()
        ' 
        ' lblTitle
        ' 
        lblTitle.AutoSize = True
        lblTitle.Font = New Font("Tahoma", 9.75F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        lblTitle.Location = New Point(16, 16)
        lblTitle.Name = "lblTitle"
        lblTitle.Size = New Size(0, 16)
        lblTitle.TabIndex = 0
        ' 
        ' lblVersion
        ' 
        lblVersion.AutoSize = True
        lblVersion.Location = New Point(16, 44)
        lblVersion.Name = "lblVersion"
        lblVersion.Size = New Size(0, 17)
        lblVersion.TabIndex = 1
        ' 
        ' lblCopyright
        ' 
        lblCopyright.AutoSize = True
        lblCopyright.Location = New Point(16, 68)
        lblCopyright.Name = "lblCopyright"
        lblCopyright.Size = New Size(0, 17)
        lblCopyright.TabIndex = 2
        ' 
        ' lblCompany
        ' 
        lblCompany.AutoSize = True
        lblCompany.Location = New Point(16, 92)
        lblCompany.Name = "lblCompany"
        lblCompany.Size = New Size(0, 17)
        lblCompany.TabIndex = 3
        ' 
        ' txtDescription
        ' 
        txtDescription.Location = New Point(16, 120)
        txtDescription.Multiline = True
        txtDescription.Name = "txtDescription"
        txtDescription.ReadOnly = True
        txtDescription.ScrollBars = ScrollBars.Vertical
        txtDescription.Size = New Size(388, 80)
        txtDescription.TabIndex = 4
        txtDescription.TabStop = False
        ' 
        ' btnOK
        ' 
        btnOK.DialogResult = DialogResult.OK
        btnOK.Location = New Point(316, 212)
        btnOK.Name = "btnOK"
        btnOK.Size = New Size(88, 30)
        btnOK.TabIndex = 0
        btnOK.Text = "&OK"
        btnOK.UseVisualStyleBackColor = True
        ' 
        ' AboutBox
        ' 
        AcceptButton = btnOK
        AutoScaleDimensions = New SizeF(8F, 16F)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        CancelButton = btnOK
        ClientSize = New Size(420, 254)
        Controls.Add(lblTitle)
        Controls.Add(lblVersion)
        Controls.Add(lblCopyright)
        Controls.Add(lblCompany)
        Controls.Add(txtDescription)
        Controls.Add(btnOK)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "AboutBox"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = "About"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents lblTitle As Label
    Friend WithEvents lblVersion As Label
    Friend WithEvents lblCopyright As Label
    Friend WithEvents lblCompany As Label
    Friend WithEvents txtDescription As TextBox
    Friend WithEvents btnOK As Button

End Class
