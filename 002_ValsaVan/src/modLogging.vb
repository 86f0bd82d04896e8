Module modLogging

    ''' <summary>
    ''' A ring buffer. Slot 0 is used only before the first wrap, and then the pointers cycle 1-250.
    ''' Flushing must keep pace: from the 250th line added between flushes, the oldest unread lines
    ''' are overwritten.
    ''' </summary>
    Public Const MessageQSize As Integer = 250
    Public MessageIPtr As Integer
    Public MessageOPtr As Integer
    Public MessageQ(MessageQSize) As String

    Public MaxLogFileSize As Integer = 10240000

    Public Sub AddToLog(iString As String)

        ' split up the strings at any CR/LF
        Dim tStrings() As String = Split(iString, vbCrLf)

        For Each tString As String In tStrings

            ' store at end of event queue the CR/LF terminated string
            MessageQ(MessageIPtr) = Now & " -- " & tString

            ' increment pointer
            MessageIPtr += 1

            If MessageIPtr > MessageQSize Then MessageIPtr = 1
            ' A full queue drops its oldest unread line.
            If MessageIPtr = MessageOPtr Then MessageOPtr = MessageOPtr Mod MessageQSize + 1
        Next

    End Sub

    Public Sub FlushLogMessageQueue(ByRef lbMsg As ListBox)
        Dim tString As String

        If MessageIPtr = MessageOPtr Then Exit Sub
        With lbMsg
            .BeginUpdate()

            Do Until MessageIPtr = MessageOPtr

                tString = MessageQ(MessageOPtr)
                If IsNothing(tString) Then tString = ""
                .Items.Add(tString)
                ' Keeps the list at no more than 500 items.
                If .Items.Count > 500 Then .Items.RemoveAt(0)
                WriteLogMessage(logFilePath, tString)
                MessageOPtr += 1
                If MessageOPtr > MessageQSize Then MessageOPtr = 1

            Loop
            .TopIndex = .Items.Count - 1
            .EndUpdate()
            .Refresh()
        End With
    End Sub

    ''' <summary>
    ''' On any exception it waits 50 ms and retries, up to 11 attempts, then drops the line.
    ''' </summary>
    Public Sub WriteLogMessage(fPath As String, iString As String)
        Dim jj As Integer = 0

        Do
            Try
                ' does file exist??
                If IO.File.Exists(fPath) Then
                    ' The size is checked before the append, so the file can exceed the limit by
                    ' one line. The copy is made before the delete so the old contents survive.
                    If FileLen(fPath) > MaxLogFileSize Then
                        IO.File.Copy(fPath, GetUniqueFileName(fPath))
                        ' and delete existing file
                        MyFileDelete(fPath)
                    End If
                End If

                IO.File.AppendAllText(fPath, iString & vbCrLf)
                Exit Sub

            Catch ex As Exception
                Dwell(50)
                jj += 1
            End Try
        Loop Until jj > 10
    End Sub

End Module
