''' <summary>
''' Adapter picker that fills its list from the 1-based myNetworkAdapters array after
''' GetNetworkAdapters and preselects the entry matching SelectedAdapter. On OK it copies the chosen
''' entry into the two public fields, which the caller reads once the form has closed.
''' </summary>
Public Class frmNetworkAdapterSelection
    Public strSelectedAdapter As String
    Public strSelectedIPAddress As String
    Private Sub FrmNetworkAdapterSelection_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Opens on the current adapter, so Cancel leaves strSelectedAdapter equal to SelectedAdapter.
        strSelectedAdapter = SelectedAdapter
        strSelectedIPAddress = ListenerIPAddress
        GetNetworkAdapters()
        lbAdapters.Items.Clear()
        For i As Integer = 1 To myNetworkAdapterCount
            lbAdapters.Items.Add(myNetworkAdapters(i).Description & "  :  " & myNetworkAdapters(i).IPAddress)
            ' A row's index is its array index minus one, so adapter 3 sits at row 2; with no
            ' match, no row is selected.
            If myNetworkAdapters(i).Description = strSelectedAdapter Then lbAdapters.SelectedIndex = i - 1
        Next
    End Sub
    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        If lbAdapters.SelectedIndex >= 0 Then
            strSelectedAdapter = myNetworkAdapters(lbAdapters.SelectedIndex + 1).Description
            strSelectedIPAddress = myNetworkAdapters(lbAdapters.SelectedIndex + 1).IPAddress
        End If
        Close()
    End Sub
    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Close()
    End Sub
End Class
