<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEditStations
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
        lvwStations = New ListView()
        colName = New ColumnHeader()
        colType = New ColumnHeader()
        colDescription = New ColumnHeader()
        colActivationKey = New ColumnHeader()
        colLicenseKey = New ColumnHeader()
        colIPAddress = New ColumnHeader()
        lblName = New Label()
        txtName = New TextBox()
        lblType = New Label()
        txtType = New TextBox()
        lblDescription = New Label()
        txtDescription = New TextBox()
        lblActivationKey = New Label()
        txtActivationKey = New TextBox()
        lblLicenseKey = New Label()
        txtLicenseKey = New TextBox()
        lblIPAddress = New Label()
        txtIPAddress = New TextBox()
        btnMoveUp = New Button()
        btnMoveDown = New Button()
        btnNew = New Button()
        btnAdd = New Button()
        btnUpdate = New Button()
        btnDelete = New Button()
        btnClose = New Button()
        SuspendLayout()
        ' 
        ' lvwStations
        ' 
        lvwStations.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lvwStations.Columns.AddRange(New ColumnHeader() {colName, colType, colDescription, colActivationKey, colLicenseKey, colIPAddress})
        lvwStations.FullRowSelect = True
        lvwStations.HideSelection = False
        lvwStations.Location = New Point(12, 12)
        lvwStations.MultiSelect = False
        lvwStations.Name = "lvwStations"
        lvwStations.Size = New Size(700, 200)
        lvwStations.TabIndex = 0
        lvwStations.UseCompatibleStateImageBehavior = False
        lvwStations.View = View.Details
        ' 
        ' colName
        ' 
        colName.Text = "Name"
        colName.Width = 90
        ' 
        ' colType
        ' 
        colType.Text = "Type"
        colType.Width = 70
        ' 
        ' colDescription
        ' 
        colDescription.Text = "Description"
        colDescription.Width = 140
        ' 
        ' colActivationKey
        ' 
        colActivationKey.Text = "Activation Key"
        colActivationKey.Width = 110
        ' 
        ' colLicenseKey
        ' 
        colLicenseKey.Text = "Licence Key"
        colLicenseKey.Width = 90
        ' 
        ' colIPAddress
        ' 
        colIPAddress.Text = "IP Address"
        colIPAddress.Width = 90
        ' 
        ' lblName
        ' 
        lblName.AutoSize = True
        lblName.Location = New Point(12, 229)
        lblName.Name = "lblName"
        lblName.Size = New Size(100, 17)
        lblName.Text = "Name"
        ' 
        ' txtName
        ' 
        txtName.Location = New Point(130, 226)
        txtName.Name = "txtName"
        txtName.Size = New Size(300, 22)
        txtName.TabIndex = 1
        ' 
        ' lblType
        ' 
        lblType.AutoSize = True
        lblType.Location = New Point(12, 259)
        lblType.Name = "lblType"
        lblType.Size = New Size(100, 17)
        lblType.Text = "Type"
        ' 
        ' txtType
        ' 
        txtType.Location = New Point(130, 256)
        txtType.Name = "txtType"
        txtType.Size = New Size(300, 22)
        txtType.TabIndex = 2
        ' 
        ' lblDescription
        ' 
        lblDescription.AutoSize = True
        lblDescription.Location = New Point(12, 289)
        lblDescription.Name = "lblDescription"
        lblDescription.Size = New Size(100, 17)
        lblDescription.Text = "Description"
        ' 
        ' txtDescription
        ' 
        txtDescription.Location = New Point(130, 286)
        txtDescription.Name = "txtDescription"
        txtDescription.Size = New Size(300, 22)
        txtDescription.TabIndex = 3
        ' 
        ' lblActivationKey
        ' 
        lblActivationKey.AutoSize = True
        lblActivationKey.Location = New Point(12, 319)
        lblActivationKey.Name = "lblActivationKey"
        lblActivationKey.Size = New Size(100, 17)
        lblActivationKey.Text = "Activation Key"
        ' 
        ' txtActivationKey
        ' 
        txtActivationKey.Location = New Point(130, 316)
        txtActivationKey.Name = "txtActivationKey"
        txtActivationKey.Size = New Size(300, 22)
        txtActivationKey.TabIndex = 4
        ' 
        ' lblLicenseKey
        ' 
        lblLicenseKey.AutoSize = True
        lblLicenseKey.Location = New Point(12, 349)
        lblLicenseKey.Name = "lblLicenseKey"
        lblLicenseKey.Size = New Size(100, 17)
        lblLicenseKey.Text = "Licence Key"
        ' 
        ' txtLicenseKey
        ' 
        txtLicenseKey.Location = New Point(130, 346)
        txtLicenseKey.Name = "txtLicenseKey"
        txtLicenseKey.Size = New Size(300, 22)
        txtLicenseKey.TabIndex = 5
        ' 
        ' lblIPAddress
        ' 
        lblIPAddress.AutoSize = True
        lblIPAddress.Location = New Point(12, 379)
        lblIPAddress.Name = "lblIPAddress"
        lblIPAddress.Size = New Size(100, 17)
        lblIPAddress.Text = "IP Address"
        ' 
        ' txtIPAddress
        ' 
        txtIPAddress.Location = New Point(130, 376)
        txtIPAddress.Name = "txtIPAddress"
        txtIPAddress.Size = New Size(300, 22)
        txtIPAddress.TabIndex = 6
        txtIPAddress.ReadOnly = True
        ' 
        ' btnMoveUp
        ' 
        btnMoveUp.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnMoveUp.Location = New Point(724, 12)
        btnMoveUp.Name = "btnMoveUp"
        btnMoveUp.Size = New Size(100, 30)
        btnMoveUp.TabIndex = 7
        btnMoveUp.Text = "Move &Up"
        btnMoveUp.UseVisualStyleBackColor = True
        ' 
        ' btnMoveDown
        ' 
        btnMoveDown.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnMoveDown.Location = New Point(724, 48)
        btnMoveDown.Name = "btnMoveDown"
        btnMoveDown.Size = New Size(100, 30)
        btnMoveDown.TabIndex = 8
        btnMoveDown.Text = "Move &Down"
        btnMoveDown.UseVisualStyleBackColor = True
        ' 
        ' btnNew
        ' 
        btnNew.Location = New Point(450, 226)
        btnNew.Name = "btnNew"
        btnNew.Size = New Size(100, 30)
        btnNew.TabIndex = 9
        btnNew.Text = "&New"
        btnNew.UseVisualStyleBackColor = True
        ' 
        ' btnAdd
        ' 
        btnAdd.Location = New Point(450, 262)
        btnAdd.Name = "btnAdd"
        btnAdd.Size = New Size(100, 30)
        btnAdd.TabIndex = 10
        btnAdd.Text = "&Add"
        btnAdd.UseVisualStyleBackColor = True
        ' 
        ' btnUpdate
        ' 
        btnUpdate.Location = New Point(450, 298)
        btnUpdate.Name = "btnUpdate"
        btnUpdate.Size = New Size(100, 30)
        btnUpdate.TabIndex = 11
        btnUpdate.Text = "U&pdate"
        btnUpdate.UseVisualStyleBackColor = True
        ' 
        ' btnDelete
        ' 
        btnDelete.Location = New Point(450, 334)
        btnDelete.Name = "btnDelete"
        btnDelete.Size = New Size(100, 30)
        btnDelete.TabIndex = 12
        btnDelete.Text = "De&lete"
        btnDelete.UseVisualStyleBackColor = True
        ' 
        ' btnClose
        ' 
        btnClose.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnClose.Location = New Point(724, 390)
        btnClose.Name = "btnClose"
        btnClose.Size = New Size(100, 30)
        btnClose.TabIndex = 13
        btnClose.Text = "&Close"
        btnClose.UseVisualStyleBackColor = True
        ' 
        ' frmEditStations
        ' 
        AutoScaleDimensions = New SizeF(8F, 16F)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        CancelButton = btnClose
        ClientSize = New Size(836, 432)
        Controls.Add(lvwStations)
        Controls.Add(lblName)
        Controls.Add(txtName)
        Controls.Add(lblType)
        Controls.Add(txtType)
        Controls.Add(lblDescription)
        Controls.Add(txtDescription)
        Controls.Add(lblActivationKey)
        Controls.Add(txtActivationKey)
        Controls.Add(lblLicenseKey)
        Controls.Add(txtLicenseKey)
        Controls.Add(lblIPAddress)
        Controls.Add(txtIPAddress)
        Controls.Add(btnMoveUp)
        Controls.Add(btnMoveDown)
        Controls.Add(btnNew)
        Controls.Add(btnAdd)
        Controls.Add(btnUpdate)
        Controls.Add(btnDelete)
        Controls.Add(btnClose)
        MinimizeBox = False
        Name = "frmEditStations"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = "Edit Stations"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents lvwStations As ListView
    Friend WithEvents colName As ColumnHeader
    Friend WithEvents colType As ColumnHeader
    Friend WithEvents colDescription As ColumnHeader
    Friend WithEvents colActivationKey As ColumnHeader
    Friend WithEvents colLicenseKey As ColumnHeader
    Friend WithEvents colIPAddress As ColumnHeader
    Friend WithEvents lblName As Label
    Friend WithEvents txtName As TextBox
    Friend WithEvents lblType As Label
    Friend WithEvents txtType As TextBox
    Friend WithEvents lblDescription As Label
    Friend WithEvents txtDescription As TextBox
    Friend WithEvents lblActivationKey As Label
    Friend WithEvents txtActivationKey As TextBox
    Friend WithEvents lblLicenseKey As Label
    Friend WithEvents txtLicenseKey As TextBox
    Friend WithEvents lblIPAddress As Label
    Friend WithEvents txtIPAddress As TextBox
    Friend WithEvents btnMoveUp As Button
    Friend WithEvents btnMoveDown As Button
    Friend WithEvents btnNew As Button
    Friend WithEvents btnAdd As Button
    Friend WithEvents btnUpdate As Button
    Friend WithEvents btnDelete As Button
    Friend WithEvents btnClose As Button

End Class
