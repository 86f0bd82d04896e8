' Writes log text to a file by stamping each line with the current time, placing it in a ring
' buffer, and draining that buffer at once. AddToLog fills the buffer and calls
' FlushLogMessageQueue, which passes each entry to WriteLogMessage. The shared MessageIPtr and
' MessageOPtr mark where the next entry is written and read.
Imports System.IO

Module modLogging

    Public Const MessageQSize As Integer = 250
    Public MessageIPtr As Integer
    Public MessageOPtr As Integer
    Public MessageQ(MessageQSize) As String
    Public MaxLogFileSize As Integer = 10240000

    Public Sub AddToLog(iString As String)
        Dim iLines() As String
        iLines = Split(iString, vbCrLf)
        For Each l In iLines
            MessageQ(MessageIPtr) = Now() & " -- " & l
            MessageIPtr += 1
            ' Wrapping goes to 1, not 0, so slot 0 of the 251-slot array is filled only on the
            ' first pass.
            If MessageIPtr > MessageQSize Then MessageIPtr = 1
            FlushLogMessageQueue()
        Next
        FlushLogMessageQueue()
    End Sub
    Public Sub FlushLogMessageQueue()
        Dim iLog As String
        ' Equal pointers mean nothing is waiting.
        If MessageIPtr = MessageOPtr Then Exit Sub
        Do While MessageIPtr <> MessageOPtr
            iLog = MessageQ(MessageOPtr)
            If IsNothing(iLog) Then iLog = ""
            WriteLogMessage(logFilePath, iLog)
            MessageOPtr += 1
            If MessageOPtr > MessageQSize Then MessageOPtr = 1
        Loop
    End Sub
    Public Sub WriteLogMessage(fPath As String, iString As String)
        Dim iRetries As Integer

        iRetries = 0

CopyLoop:
        Try
            If System.IO.File.Exists(fPath) Then
                If FileLen(fPath) > MaxLogFileSize Then
                    File.Copy(fPath, GetUniqueFileName(fPath))
                    MyFileDelete(fPath)
                End If
            End If
            File.AppendAllText(fPath, iString & vbCrLf)

        Catch ex As Exception
            ' Any exception waits 50 ms while pumping UI events, then restarts from the size
            ' check; after 11 failed attempts this line is not written.
            Dwell(50)
            iRetries += 1
            If iRetries <= 10 Then GoTo CopyLoop
        End Try

    End Sub

End Module
