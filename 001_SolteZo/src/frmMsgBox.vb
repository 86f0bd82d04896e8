''' <summary>
''' Shows a custom message box that mimics MsgBox, with an optional timeout. The caller sets the
''' prompt, title, style and timeout before showing the form. When the form is shown, it picks the
''' icon from the style's icon bits and shows and positions the buttons given by the low four bits.
''' It then waits in a DoEvents loop, which the click handlers end by raising their flags, as does
''' bClosing or the timeout running out. Response is then set (Abort on timeout), the position is
''' saved and the form closes.
''' </summary>
Public Class frmMsgBox
    Public Property PromptMessage As String
    Public Property TitleMessage As String
    Public Property Buttons As MsgBoxStyle
    Public Property Response As MsgBoxResult
    Public Property Timeout As Integer
    Public Property StartupPosition As FormStartPosition
    Public Property blnOK As Boolean
    Public Property blnCancel As Boolean
    Public Property blnYes As Boolean
    Public Property blnNo As Boolean
    Public Property blnAbort As Boolean
    Public Property blnRetry As Boolean
    Public Property blnIgnore As Boolean
    Private Sub FrmMsgBox_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Clearing the flags first matters when the same instance is shown again; a flag left over
        ' from an earlier click would end the wait at once.
        blnYes = False : blnNo = False : blnOK = False
        blnAbort = False : blnRetry = False : blnIgnore = False
        blnCancel = False

        'Set Title
        Me.Text = TitleMessage

        'Set Prompt
        lblPrompt.Text = PromptMessage

        'Set Icon
        Response = MsgBoxResult.Cancel
        ' Response starts as Cancel. Exclamation's value contains Question's bit, so Exclamation
        ' must be tested before Question. Critical alone matches no branch and sets no image.
        If (Buttons And MsgBoxStyle.Information) = MsgBoxStyle.Information Then
            Pic1.Image = ICOInfo
        ElseIf (Buttons And MsgBoxStyle.Exclamation) = MsgBoxStyle.Exclamation Then
            Pic1.Image = ICOExclamation
        ElseIf (Buttons And MsgBoxStyle.Question) = MsgBoxStyle.Question Then
            Pic1.Image = ICOQuestion
        End If

        'Determine and position buttons
        'Use the actual buttons parameters (removing the info icon)
        btnOk.Visible = False : btnYes.Visible = False : btnNo.Visible = False : btnAbort.Visible = False
        btnRetry.Visible = False : btnIgnore.Visible = False : btnCancel.Visible = False
        ' Keeps only the bits that select the button set and drops the icon and modality bits. For
        ' example, YesNo (4) plus Question (32) gives 36, and 36 And &HF is 4. A value outside 0
        ' to 5 leaves every button hidden.
        Buttons = Buttons And &HF
        Select Case Buttons
            Case MsgBoxStyle.OkOnly
                btnOk.Visible = True
                ' Buttons fill right-aligned slots at 304, 206 and 108, which are 98 pixels apart.
                btnOk.Left = 304
            Case MsgBoxStyle.OkCancel
                btnOk.Visible = True
                btnOk.Left = 206
                btnCancel.Visible = True
                btnCancel.Left = 304
            Case MsgBoxStyle.AbortRetryIgnore
                btnAbort.Visible = True
                btnAbort.Left = 108
                btnRetry.Visible = True
                btnRetry.Left = 206
                btnIgnore.Visible = True
                btnIgnore.Left = 304
            Case MsgBoxStyle.YesNoCancel
                btnYes.Visible = True
                btnYes.Left = 108
                btnNo.Visible = True
                btnNo.Left = 206
                btnCancel.Visible = True
                btnCancel.Left = 304
            Case MsgBoxStyle.YesNo
                btnYes.Visible = True
                btnYes.Left = 206
                btnNo.Visible = True
                btnNo.Left = 304
            Case MsgBoxStyle.RetryCancel
                btnRetry.Visible = True
                btnRetry.Left = 206
                btnCancel.Visible = True
                btnCancel.Left = 304
        End Select

        ' Timeout is in milliseconds. Because Loop Until tests at the end, a timeout of zero or
        ' less still runs one pass.
        Dim intTimeOut As Integer = Timeout
        Dim sw As New Stopwatch
        sw.Start()
        Do
            ' DoEvents lets the click handlers run and set their flags while this Shown handler is
            ' still executing.
            Application.DoEvents()
            If blnOK Then Exit Do
            If blnYes Then Exit Do
            If blnNo Then Exit Do
            If blnCancel Then Exit Do
            If blnAbort Then Exit Do
            If blnIgnore Then Exit Do
            If blnRetry Then Exit Do
            If bClosing Then Exit Do
        Loop Until sw.ElapsedMilliseconds >= intTimeOut

        ' If more than one flag is set, the later lines win, so Cancel has the last word.
        If blnOK Then Response = MsgBoxResult.Ok
        If blnYes Then Response = MsgBoxResult.Yes
        If blnNo Then Response = MsgBoxResult.No
        If blnAbort Then Response = MsgBoxResult.Abort
        If blnIgnore Then Response = MsgBoxResult.Ignore
        If blnRetry Then Response = MsgBoxResult.Retry
        If blnCancel Then Response = MsgBoxResult.Cancel

        'If we have a timeout then the response is Abort
        If sw.ElapsedMilliseconds < intTimeOut Then
        Else
            ' With Timeout 5000 and no click, the loop exits once 5000 ms have passed and the
            ' result is Abort.
            Response = MsgBoxResult.Abort
        End If

        SaveFormPosition(Me)
        ' BeginInvoke queues Close to run after this Shown handler returns, rather than closing in
        ' the middle of it.
        BeginInvoke(New MethodInvoker(AddressOf Close))
    End Sub
    ''' <summary>
    ''' Each click handler only sets its flag. The wait loop in the Shown handler sees it on its
    ''' next pass.
    ''' </summary>
    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        blnOK = True
    End Sub
    Private Sub BtnYes_Click(sender As Object, e As EventArgs) Handles btnYes.Click
        blnYes = True
    End Sub
    Private Sub BtnNo_Click(sender As Object, e As EventArgs) Handles btnNo.Click
        blnNo = True
    End Sub
    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        blnCancel = True
    End Sub
    Private Sub BtnAbort_Click(sender As Object, e As EventArgs) Handles btnAbort.Click
        blnAbort = True
    End Sub
    Private Sub BtnIgnore_Click(sender As Object, e As EventArgs) Handles btnIgnore.Click
        blnIgnore = True
    End Sub
    Private Sub BtnRetry_Click(sender As Object, e As EventArgs) Handles btnRetry.Click
        blnRetry = True
    End Sub
End Class
