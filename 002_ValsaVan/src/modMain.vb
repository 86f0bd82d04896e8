' Shared helpers for the rest of the program: mapping license status values to and from text,
' restarting timers, waiting while the UI stays responsive, pulling numbers and fields out of
' text, padding and centring text for the log, converting between decimal and hexadecimal,
' comparing dates, formatting durations, and trimming a folder down to a maximum number of files.
' CleanupFolder relies on MyFileDelete, which retries through Dwell. Dwell calls
' Application.DoEvents, so events can run while any of these waits. Failures in CleanupFolder are
' written through AddToLog.
Imports System.Management
Imports System.Runtime.InteropServices

Module modMain

#Region "Structures and Enumerations"

#End Region

#Region "Functions - Miscellaneous, Old"

    ''' <summary>
    ''' The match ignores case because of ToUpper. Any other text, such as "in-use" with a hyphen,
    ''' gives NONE.
    ''' </summary>
    Public Function StringToStatus(ByVal strStatus As String) As modPublics.StatusEnum
        Select Case strStatus.ToUpper
            Case "LOCKED" : Return StatusEnum.LOCKED
            Case "AVAILABLE" : Return StatusEnum.AVAILABLE
            Case "IN USE" : Return StatusEnum.IN_USE
            Case "CHECKED OUT" : Return StatusEnum.CHECKED_OUT
        End Select
        Return StatusEnum.NONE
    End Function

    ''' <summary>
    ''' This reverses StringToStatus. Its mixed-case output goes back through StringToStatus
    ''' unchanged because that function upper-cases first. NONE, or any value not defined in the
    ''' enum, gives "None".
    ''' </summary>
    Public Function StatusToString(ByVal iStatus As modPublics.StatusEnum) As String
        Select Case iStatus
            Case StatusEnum.LOCKED : Return "Locked"
            Case StatusEnum.AVAILABLE : Return "Available"
            Case StatusEnum.IN_USE : Return "In Use"
            Case StatusEnum.CHECKED_OUT : Return "Checked Out"
        End Select
        Return "None"
    End Function

    ''' <summary>
    ''' Turning the timer off before setting the interval and back on afterwards restarts the
    ''' countdown, so the new interval is measured from this call even if the timer was already
    ''' running.
    ''' </summary>
    Public Sub TimerEnable(ByRef iTimer As Timer, ByVal iInterval As Integer)
        iTimer.Enabled = False
        iTimer.Interval = iInterval
        iTimer.Enabled = True
    End Sub

    ''' <summary>
    ''' This is a busy wait that keeps the UI message queue pumped, so window events and timer ticks
    ''' can run during the wait. Zero or a negative value returns after one DoEvents pass.
    ''' </summary>
    Public Sub Dwell(ByVal intMilliseconds As Integer)
        Dim myDT As New Stopwatch
        myDT.Start()
        Do
            Application.DoEvents()
        Loop Until myDT.ElapsedMilliseconds >= intMilliseconds
    End Sub

    Public Sub MakeFolder(ByVal iFolder As String)
        Try
            ' Any failure is swallowed, so the caller cannot tell whether the folder now exists.
            If System.IO.Directory.Exists(iFolder) = False Then System.IO.Directory.CreateDirectory(iFolder)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Scanning starts at 1-based position iPtr and skips characters that are not allowed until a
    ''' run of allowed ones begins. It stops at the first disallowed character after that run and
    ''' leaves iPtr on it, so repeated calls walk through successive numbers. Example: "T=12.5C"
    ''' with iPtr 1 collects "12.5", returns 12.5 and leaves iPtr at 7. With iDigitsOnly set, "-3"
    ''' gives 3. An empty run gives Val("") = 0.
    ''' </summary>
    Public Function GetDblValue(ByVal iString As String, ByRef iPtr As Integer, Optional ByVal iDigitsOnly As Boolean = False) As Double
        Dim strRet As String = ""
        Dim strChar As String
        Dim strAllow As String = "0123456789-+."
        If iDigitsOnly Then strAllow = "0123456789"
        Do
            If iPtr > Len(iString) Then Exit Do
            strChar = Mid(iString, iPtr, 1)
            If InStr(strAllow, strChar) Then
                strRet += strChar
            Else
                If strRet <> "" Then Exit Do
            End If
            iPtr += 1
        Loop
        GetDblValue = Val(strRet)
    End Function

    ''' <summary>
    ''' Padding goes on the right up to iLength. Longer strings are returned whole, not truncated,
    ''' and Nothing is treated as "".
    ''' </summary>
    Public Function PadString(ByVal iString As String, ByVal iLength As Integer, ByVal padChar As String) As String
        Dim myLen As Integer
        If IsNothing(iString) Then iString = ""
        myLen = iLength - iString.Length
        PadString = iString
        If myLen > 0 Then PadString += StrDup(myLen, padChar)
    End Function

    ''' <summary>
    ''' The left side gets half the shortfall, rounded down, and the right side gets the rest.
    ''' Example: "ab", 7, "*" has a shortfall of 5, giving "**ab***". A shortfall of exactly 1
    ''' leaves the string unpadded.
    ''' </summary>
    Public Function CenterString(ByVal iString As String, ByVal iLength As Integer, ByVal padChar As String) As String
        Dim myLen As Integer
        myLen = iLength - iString.Length
        CenterString = iString
        If myLen > 1 Then
            CenterString = StrDup(myLen \ 2, padChar) & iString
            If CenterString.Length < iLength Then CenterString &= StrDup(iLength - CenterString.Length, padChar)
        End If
    End Function

    ''' <summary>
    ''' The result always has exactly Rlen hex digits, most significant first, with leading zeros
    ''' kept. A value of 16^Rlen or more returns "0". A negative value is wrapped by adding 16^Rlen,
    ''' which gives two's-complement digits. Example: -1 with Rlen 2 becomes 255 and then "FF".
    ''' </summary>
    Public Function Base10To16(ByVal Base10V As Double, ByVal Rlen As Integer) As String
        Dim bi As Integer
        Dim str16 As String = ""
        If Base10V >= (16 ^ Rlen) Then
            Return "0"
        Else
            If Base10V < 0 Then Base10V = Base10V + (16 ^ Rlen)

            For bi = Rlen - 1 To 0 Step -1
                ' size of a000,0000,0000,0000 & 00a0,0000,0000,0000 = 16 ^ 15 
                ' 16^15 = this is to get the weight of a
                ' remainder of this divided by 16 ^ ( i-1 ) is the next Base16V

                ' below we are building a string of a hex number
                ' first identify the value of the hex digit
                ' convert to a character
                ' add it to the string
                Dim Base16V As Integer : Base16V = CInt(Fix(Base10V / (16 ^ bi)))
                ' Mid is 1-based, so digit value 0 maps to position 1 of the digit table.
                str16 = str16 & Mid("0123456789ABCDEF", Base16V + 1, 1)
                ' Removing this digit's weight leaves the remainder for the next, lower power of
                ' 16.
                Base10V = Base10V - (Base16V * (16 ^ bi))
            Next bi
            Return str16
        End If
    End Function

    ''' <summary>
    ''' Removing "&amp;" and "H" lets both "&amp;H1F" and "1F" parse. Digits are read from the right
    ''' with weights 16^0, 16^1 and so on. Example: "1F" gives 15 + 1 × 16 = 31.
    ''' </summary>
    Public Function Base16To10(ByVal iVal As String) As Double
        Dim strVal As String = Replace(iVal, "&", "").ToUpper
        Dim dblRetVal As Double = 0
        Dim hxDigit As Integer ' points to 0-9A-F in hex constant 0123456789ABCDEF
        Dim iLoop As Integer
        strVal = Replace(strVal, "H", "")
        For iLoop = 0 To Len(strVal) - 1
            hxDigit = InStr(1, "0123456789ABCDEF", _
            Mid(strVal, Len(strVal) - iLoop, 1), vbTextCompare) - 1
            dblRetVal = dblRetVal + hxDigit * (16 ^ iLoop)
        Next iLoop
        Base16To10 = dblRetVal 'set the result to the function name
    End Function

    ''' <summary>
    ''' The text is split on colons and the chosen field is returned trimmed. A negative index
    ''' returns the last field, and an index past the end returns "". Example: "Status: Available"
    ''' with index 1 gives "Available".
    ''' </summary>
    Public Function GetSplitItem(ByVal iString As String, ByVal iIndex As Integer) As String
        On Error GoTo L0
        Dim strRet As String = ""
        Dim sLine As String = iString
        If IsNothing(sLine) Then sLine = ""
        Dim iArray() As String = Split(sLine, ":")
        If iIndex < 0 Then
            strRet = iArray(UBound(iArray)).Trim
        Else
            If iIndex <= UBound(iArray) Then
                strRet = iArray(iIndex).Trim
            End If
        End If
        Return strRet
' This label is reached only through On Error, because the Return above leaves the function on
' normal runs.
L0:
        Return ""
    End Function

    ''' <summary>
    ''' This is the same as GetSplitItem but with a delimiter chosen by the caller. GetMyIPAddress
    ''' uses it with "." and index 0 to get the first octet.
    ''' </summary>
    Public Function StrSplitItem(ByVal iString As String, ByVal sDelimiter As String, ByVal iIndex As Integer) As String
        On Error GoTo L0
        Dim strRet As String = ""
        Dim sLine As String = iString
        If IsNothing(sLine) Then sLine = ""
        Dim iArray() As String = Split(sLine, sDelimiter)
        If iIndex < 0 Then
            strRet = iArray(UBound(iArray)).Trim
        Else
            If iIndex <= UBound(iArray) Then
                strRet = iArray(iIndex).Trim
            End If
        End If
        Return strRet
L0:
        Return ""
    End Function

    ''' <summary>
    ''' Only the calendar date is compared and times are ignored. All three parts are needed
    ''' because, for example, the 5th of two different months shares the same day number.
    ''' </summary>
    Public Function SameDay(ByVal dDateTime1 As Date, ByVal dDateTime2 As Date) As Boolean
        If DatePart(DateInterval.Day, dDateTime1) <> DatePart(DateInterval.Day, dDateTime2) Then Return False
        If DatePart(DateInterval.Month, dDateTime1) <> DatePart(DateInterval.Month, dDateTime2) Then Return False
        If DatePart(DateInterval.Year, dDateTime1) <> DatePart(DateInterval.Year, dDateTime2) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Example: 90061 seconds is 1 day (86400), leaving 3661, which is 1 hour, leaving 61, which is
    ''' 1 minute and 1 second. The result is "1d: 1h: 01m: 01s". Only minutes and seconds are
    ''' zero-padded.
    ''' </summary>
    Public Function SecondsToTime(ByVal lSeconds As Integer) As String
        Dim lDays As Integer
        Dim lHours As Integer
        Dim lMinutes As Integer
        Dim lSecs As Integer
        Dim lTotalSecs As Integer
        lTotalSecs = lSeconds
        lDays = lTotalSecs \ 86400
        lTotalSecs -= lDays * 86400
        lHours = lTotalSecs \ 3600
        lTotalSecs -= lHours * 3600
        lMinutes = lTotalSecs \ 60
        lTotalSecs -= lMinutes * 60
        lSecs = lTotalSecs
        Return lDays & "d: " & lHours & "h: " & Format(lMinutes, "00") & "m: " & Format(lSecs, "00") & "s"
    End Function

    ''' <summary>
    ''' Each pass rescans the folder and deletes the one file with the oldest last-write time, until
    ''' at most iMaxFiles match strFilter, or until a file cannot be deleted. Returns the number deleted.
    ''' </summary>
    Public Function CleanupFolder(ByVal strFolderPath As String, ByVal strFilter As String, ByVal iMaxFiles As Integer) As Integer
        On Error GoTo L0
        Dim iRet As Integer
        Dim strFile As String = ""
        Dim dFile As Date = Now
        iRet = 0
        ' The folder is listed again on each pass, so files that others add or remove are counted.
        While System.IO.Directory.GetFiles(strFolderPath, strFilter).Count > iMaxFiles
            strFile = ""
            ' Starting from Date.MaxValue makes the first file listed always become the candidate.
            dFile = Date.MaxValue
            For Each myFile As String In System.IO.Directory.GetFiles(strFolderPath, strFilter)
                If System.IO.File.GetLastWriteTime(myFile) < dFile Then
                    dFile = System.IO.File.GetLastWriteTime(myFile)
                    strFile = myFile
                End If
            Next
            If strFile <> "" Then
                ' Stopping at the first failed delete prevents an endless loop, because the next
                ' pass would pick the same oldest file again.
                If Not MyFileDelete(strFile) Then Return iRet
                iRet += 1
            End If
        End While
        Return iRet
L0:
        AddToLog("Error in CleanupFolder:  " & Err.Number & " - " & Err.Description)
        Return CleanupFolder
    End Function

    ''' <summary>
    ''' This makes up to four delete attempts with a 200 ms Dwell after each failure, about 800 ms
    ''' of waiting in total, while messages keep being pumped. It returns False if the file does not
    ''' exist or every attempt fails.
    ''' </summary>
    Public Function MyFileDelete(ByVal iPath As String) As Boolean
        Dim iLoop As Integer
        Dim myResult As Boolean
        If System.IO.File.Exists(iPath) = False Then
            myResult = False
        Else
            iLoop = 0
            Do
                Try
                    System.IO.File.Delete(iPath)
                    myResult = True
                    Return myResult
                Catch ex As Exception
                End Try
                Dwell(200)
                iLoop += 1
            Loop Until iLoop >= 4
            myResult = False
        End If
        Return myResult
    End Function

#End Region

End Module
