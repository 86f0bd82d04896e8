''' <summary>
''' About box that shows MyAppVersion in lblVersion when displayed and closes on OK.
''' </summary>
Public Class frmSplash
    Private Sub FrmSplash_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        lblVersion.Text = MyAppVersion
    End Sub
    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        Close()
    End Sub
End Class
