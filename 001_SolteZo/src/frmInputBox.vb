''' <summary>
''' Timed input box whose Shown handler runs its own wait loop. Callers set PromptMessage,
''' TitleMessage, DefaultValue and Timeout before showing it. The loop pumps messages until OK,
''' Cancel, the shared bClosing flag or the timeout ends it, and Response then holds the typed text
''' or an empty string.
''' </summary>
Public Class frmInputBox
    Public Property PromptMessage As String
    Public Property TitleMessage As String
    Public Property DefaultValue As String
    Public Property Response As String
    Public Property Timeout As Integer
    Public Property blnOK As Boolean
    Public Property blnCancel As Boolean
    Private Sub FrmInputBox_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Cleared first so that a reused form does not end its wait at once.
        blnOK = False : blnCancel = False

        Me.Text = TitleMessage
        lblPrompt.Text = PromptMessage
        txtInput.Text = DefaultValue
        txtInput.SelectAll()
        txtInput.Focus()

        ' Timeout is in milliseconds; an answer given after it has run out counts as none.
        Dim sw As New Stopwatch
        sw.Start()
        Do
            Application.DoEvents()
            If blnOK Then Exit Do
            If blnCancel Then Exit Do
            If bClosing Then Exit Do
        Loop Until sw.ElapsedMilliseconds >= Timeout

        Response = ""
        If blnOK And sw.ElapsedMilliseconds < Timeout Then Response = txtInput.Text

        SaveFormPosition(Me)
        ' Close is queued so it runs after this handler has returned.
        BeginInvoke(New MethodInvoker(AddressOf Close))
    End Sub
    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        blnOK = True
    End Sub
    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        blnCancel = True
    End Sub
End Class
