Imports System.Windows.Forms

Namespace RenleTro.Windows.Forms

    ''' <summary>
    ''' While Enabled, minimising the form hides it behind a tray icon; double-clicking the icon
    ''' restores it.
    ''' </summary>
    Public Class MinToSysTrayMgr
        Private ReadOnly mForm As Form
        Private ReadOnly mIcon As NotifyIcon
        Private mEnabled As Boolean
        Private mRestoreState As FormWindowState = FormWindowState.Normal

        Public Sub New(form As Form, enabled As Boolean)
            mForm = form
            mEnabled = enabled
            mIcon = New NotifyIcon With {.Icon = form.Icon, .Text = Left(form.Text, 63), .Visible = False}
            AddHandler mIcon.DoubleClick, AddressOf Icon_DoubleClick
            AddHandler form.Resize, AddressOf Form_Resize
            AddHandler form.FormClosed, Sub() mIcon.Dispose()
        End Sub

        Public Property Enabled As Boolean
            Get
                Return mEnabled
            End Get
            Set(value As Boolean)
                mEnabled = value
            End Set
        End Property

        Private Sub Form_Resize(sender As Object, e As EventArgs)
            If mForm.WindowState = FormWindowState.Minimized Then
                If mEnabled Then
                    mIcon.Icon = mForm.Icon
                    mIcon.Visible = True
                    mForm.Hide()
                End If
            Else
                mRestoreState = mForm.WindowState
            End If
        End Sub

        Private Sub Icon_DoubleClick(sender As Object, e As EventArgs)
            mForm.Show()
            mForm.WindowState = mRestoreState
            mForm.Activate()
            mIcon.Visible = False
        End Sub
    End Class

End Namespace
