Imports System.Windows.Forms

Namespace RenleTro.Windows.Forms

    ''' <summary>
    ''' While Enabled (False until set), minimising the form hides it behind a tray icon;
    ''' double-clicking the icon restores it, to the state it had before it was minimised when
    ''' restorePreviousState is True, else to Normal.
    ''' </summary>
    Public Class MinToSysTrayMgr
        Private ReadOnly mForm As Form
        Private ReadOnly mIcon As NotifyIcon
        Private mEnabled As Boolean
        Private ReadOnly mRestorePreviousState As Boolean
        Private mRestoreState As FormWindowState = FormWindowState.Normal

        Public Sub New(form As Form, restorePreviousState As Boolean)
            mForm = form
            mRestorePreviousState = restorePreviousState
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
            mForm.WindowState = If(mRestorePreviousState, mRestoreState, FormWindowState.Normal)
            mForm.Activate()
            mIcon.Visible = False
        End Sub
    End Class

End Namespace
