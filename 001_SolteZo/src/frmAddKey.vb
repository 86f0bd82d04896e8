''' <summary>
''' Dialog that hands the typed name and key to FrmMain.AddLicense, shows the outcome in a message
''' box that closes itself after 60 s, then has FrmMain reload the license file.
''' </summary>
Public Class frmAddKey
    Private Sub BtnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        ' a status of 0 is good, 1 indicates a duplicate key, 2 indicates an invalid key
        Select Case FrmMain.AddLicense(txtName.Text, txtKey.Text)
            Case 0
                MyMsgBox("The license was added", vbInformation, MyAppName, FormStartPosition.CenterScreen, 60000)
            Case 1
                MyMsgBox("The license is already in the list!", vbExclamation, MyAppName, FormStartPosition.CenterScreen, 60000)
            ' Any status other than 0 or 1 lands here, not just 2.
            Case Else
                MyMsgBox("The license is invalid!", vbExclamation, MyAppName, FormStartPosition.CenterScreen, 60000)
        End Select
        FrmMain.CMD_Get_License_File()
    End Sub
    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Close()
    End Sub
End Class
