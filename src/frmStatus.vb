''' <summary>
''' Closing this window sets the module-wide bCancel flag and shows frmMain again; loading does
''' nothing.
''' </summary>
Public Class frmStatus
    Private Sub frmStatus_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        bCancel = True
        frmMain.Show()
    End Sub

    Private Sub frmStatus_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

End Class
