' Gathers helpers shared across the program: display text for status values, number and hex
' conversion, reading a tab-separated key table into records, duration and date checks, padding
' and CSV splitting, trimming a folder to a file count, repeated delete attempts, and the custom
' input and message dialogs. GetKeyTable calls DeconstructKey on each key code before
' GenerateSerial, GenerateProductDescription and PCode, none of which take the code as an
' argument, so that order per key must be kept. CleanupFolder and the logging module both delete
' through MyFileDelete.
Imports System.IO

Module modMain

    ''' <summary>
    ''' Matches on the enum member name, so any member other than the four listed shows as None.
    ''' </summary>
    Public Function StatusToString(iStatus As StatusEnum) As String
        Select Case iStatus.ToString
            Case "LOCKED"
                Return "Locked"
            Case "AVAILABLE"
                Return "Available"
            Case "IN_USE"
                Return "In Use"
            Case "CHECKED_OUT"
                Return "Checked Out"
            Case Else
                Return "None"
        End Select
    End Function
    ''' <summary>
    ''' Same mapping for a status name already held as text.
    ''' </summary>
    Public Function StatusToString(iStatus As String) As String
        Select Case iStatus
            Case "LOCKED"
                Return "Locked"
            Case "AVAILABLE"
                Return "Available"
            Case "IN_USE"
                Return "In Use"
            Case "CHECKED_OUT"
                Return "Checked Out"
            Case Else
                Return "None"
        End Select
    End Function
    ''' <summary>
    ''' Disabling first restarts the countdown, so a full new interval passes before the next Tick
    ''' even if the timer was running.
    ''' </summary>
    Public Sub TimerEnable(ByRef iTimer As Timer, iInterval As Integer)
        iTimer.Enabled = False
        iTimer.Interval = iInterval
        iTimer.Enabled = True
    End Sub
    ''' <summary>
    ''' Spins while calling Application.DoEvents, so timer ticks and other UI events, including
    ''' calls back into this code, can run during the wait; zero or less still does one DoEvents
    ''' pass.
    ''' </summary>
    Public Sub Dwell(ByVal intMilliseconds As Integer)
        Dim oT0 As System.Diagnostics.Stopwatch
        oT0 = New System.Diagnostics.Stopwatch()
        oT0.Start()
        Do
            Application.DoEvents()
        Loop While oT0.ElapsedMilliseconds < intMilliseconds
    End Sub
    Public Function GetSplitItem(iString As String, iIndex As Integer) As String
        Dim iArray() As String
        iArray = Split(iString, ":")
        If iIndex > UBound(iArray) Then
            Return ""
        Else
            Return iArray(iIndex).Trim
        End If
    End Function
    ''' <summary>
    ''' Scans from the 1-based position iPtr, skipping disallowed characters until the first allowed
    ''' one, then collecting until the next disallowed one, where iPtr is left so repeated calls
    ''' walk the string. "x=12.5,7" from 1 returns 12.5 with iPtr at 7, the comma; the next call
    ''' returns 7. Val reads only the leading number, so "1-2" gives 1, and no allowed characters
    ''' gives 0.
    ''' </summary>
    Public Function GetDblValue(iString As String, ByRef iPtr As Integer, Optional iDigitsOnly As Boolean = False) As Double
        Dim strChar As String
        Dim iStr As String
        Dim iValidStr As String

        iValidStr = "0123456789-+."
        ' With iDigitsOnly, signs and decimal points also act as separators.
        If iDigitsOnly Then iValidStr = "0123456789"

        iStr = ""
        Do While iPtr <= Len(iString)
            strChar = Mid(iString, iPtr, 1)
            If InStr(iValidStr, strChar) Then
                iStr &= strChar
            Else
                If iStr <> "" Then Exit Do
            End If
            iPtr += 1
        Loop
        Return Val(iStr)
    End Function
    ''' <summary>
    ''' Slot 0 is skipped, so 0 serves as the not-found result; the serial comparison ignores case.
    ''' </summary>
    Public Function GetKeyIndex(iSerialNumber As String) As Integer
        Dim iC, iM As Integer
        iM = UBound(pKeys)
        For iC = 1 To iM
            If pKeys(iC).KeySerial.ToUpper = iSerialNumber.ToUpper Then Return iC
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Expects a count, then six tab-separated fields per key: name, code, status, "client:ip",
    ''' watchdog value and status date. keyCount comes from the leading field, not from the keys
    ''' parsed. Only codes that DeconstructKey accepts are added, filling the result from index 1
    ''' and leaving slot 0 empty.
    ''' </summary>
    Public Function GetKeyTable(iKeyTable As String, ByRef keyCount As Integer) As EvnoLioLicense()
        Dim iPtr As Integer
        Dim iWord() As String
        Dim odList(0) As EvnoLioLicense
        Dim keysFound As Integer

        keyCount = 0
        iPtr = 1
        keysFound = 0
        iWord = Split(iKeyTable, vbTab, -1, CompareMethod.Text)
        If IsNothing(iWord) Then Return odList
        ' Seven fields are the count plus one full key group; anything shorter returns just the
        ' empty slot 0.
        If UBound(iWord) < 6 Then Return odList
        keyCount = Val(iWord(0))
        Do
            If DeconstructKey(iWord(iPtr + 1)) Then
                keysFound += 1
                ReDim Preserve odList(keysFound)
                With odList(keysFound)
                    .KeyName = iWord(iPtr)
                    .KeyCode = iWord(iPtr + 1)
                    .KeySerial = GenerateSerial()
                    .Product = GenerateProductDescription()
                    .ProductCode = Val(PCode)
                    ' A numeric status maps 1 to IN_USE, 2 to CHECKED_OUT and any other number to
                    ' AVAILABLE; text must name an enum member, otherwise Enum.Parse throws.
                    If IsNumeric(iWord(iPtr + 2)) Then
                        Select Case iWord(iPtr + 2)

                            Case "1"
                                .Status = StatusEnum.IN_USE
                            Case "2"
                                .Status = StatusEnum.CHECKED_OUT
                            Case Else
                                .Status = StatusEnum.AVAILABLE

                        End Select
                    Else
                        .Status = [Enum].Parse(GetType(StatusEnum), iWord(iPtr + 2))
                    End If
                    ' A missing name or ip part becomes an empty string.
                    .ClientName = GetSplitItem(iWord(iPtr + 3), 0)
                    .ClientIP = GetSplitItem(iWord(iPtr + 3), 1)
                    .WatchDog = Val(iWord(iPtr + 4))
                    ' A date that does not convert falls back to the current time.
                    If IsValidDate(iWord(iPtr + 5)) Then
                        .StatusDate = iWord(iPtr + 5)
                    Else
                        .StatusDate = Now()
                    End If
                End With
            End If
            ' Moves to the next six-field group; with two keys the fields end at index 12, so iPtr
            ' becomes 13, which is not below 11, and the loop stops.
            iPtr += 6
        Loop While iPtr < UBound(iWord) - 1

        Return odList

    End Function
    ''' <summary>
    ''' Emits exactly Rlen hex digits, taking one digit per power of 16 from the highest down, so
    ''' leading zeros are kept: 300 with Rlen 3 gives "12C". Negatives are offset by 16^Rlen, so -1
    ''' with Rlen 2 becomes 255, "FF". A value at or above 16^Rlen returns "0".
    ''' </summary>
    Public Function Base10To16(ByVal Base10V As Double, ByVal Rlen As Integer) As String
        Dim Remainder As Integer
        Dim Hex As String = ""
        Dim iPosition As Integer
        Base10To16 = 0
        If Base10V >= 16 ^ Rlen Then Exit Function    'Out of bounds
        If Base10V < 0 Then
            Base10V = Base10V + (16 ^ Rlen)    'Special handling of negative numbers
        End If
        For iPosition = Rlen - 1 To 0 Step -1
            Remainder = CInt(Fix(Base10V / (16 ^ iPosition)))
            Hex = Hex & Mid(("0123456789ABCDEF"), Remainder + 1, 1)
            Base10V = Base10V - (Remainder * (16 ^ iPosition))
        Next
        Base10To16 = Hex
    End Function
    ''' <summary>
    ''' Strips "&amp;" and "H", so "&amp;H1F" and "1f" both give 31, then adds each digit times its
    ''' power of 16 counted from the right. A character outside 0-9 and A-F counts as -1, and a
    ''' negative total becomes 0.
    ''' </summary>
    Public Function Base16To10(iVal As String) As Double

        Dim iC As Integer, iU As String
        Dim iCount As Integer

        Base16To10 = 0
        iU = Replace(iVal, "&", "").ToUpper
        iU = Replace(iU, "H", "")
        For iCount = 0 To Len(iU) - 1
            iC = InStr("0123456789ABCDEF", Mid(iU, Len(iU) - iCount, 1), CompareMethod.Text) - 1
            Base16To10 = Base16To10 + iC * (16 ^ iCount)
        Next
        If Base16To10 < 0 Then Base16To10 = 0

    End Function
    ''' <summary>
    ''' Splits by integer division: 90061 gives "1d: 1h: 01m: 01s". Minutes and seconds are
    ''' zero-padded to two digits, days and hours are not.
    ''' </summary>
    Public Function SecondsToTime(lSeconds As Integer) As String

        Dim iSeconds As Integer
        Dim iDays As Integer
        Dim iHours As Integer
        Dim iMinutes As Integer

        iSeconds = lSeconds
        iDays = iSeconds \ (60 * 60 * 24)
        iSeconds = iSeconds - (iDays * 60 * 60 * 24)
        iHours = iSeconds \ (60 * 60)
        iSeconds = iSeconds - (iHours * 60 * 60)
        iMinutes = iSeconds \ 60
        iSeconds = iSeconds - (iMinutes * 60)


        Return iDays & "d: " & iHours & "h: " & Format(iMinutes, "00") & "m: " & Format(iSeconds, "00") & "s"
    End Function

    ''' <summary>
    ''' Compares only day, month and year, so times of day are ignored.
    ''' </summary>
    Public Function SameDay(dDateTime1 As Date, dDateTime2 As Date) As Boolean
        If DatePart(DateInterval.Day, dDateTime1) <> DatePart(DateInterval.Day, dDateTime2) Then Return False
        If DatePart(DateInterval.Month, dDateTime1) <> DatePart(DateInterval.Month, dDateTime2) Then Return False
        If DatePart(DateInterval.Year, dDateTime1) <> DatePart(DateInterval.Year, dDateTime2) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Uses the implicit string-to-Date conversion, which follows the current culture; any string
    ''' it rejects throws and gives False.
    ''' </summary>
    Public Function IsValidDate(iDate As String) As Boolean
        Dim iTestDate As Date
        Try
            iTestDate = iDate
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Opens the file through the shell, so a document starts in its associated program with its
    ''' own folder as working directory; On Error Resume Next passes over any failure to start.
    ''' </summary>
    Public Sub ShellFile(SFile As String)

        On Error Resume Next
        Dim t As New Process
        With t
            .StartInfo.UseShellExecute = True
            .StartInfo.Arguments = ""
            .StartInfo.WorkingDirectory = Path.GetDirectoryName(SFile)
            .StartInfo.CreateNoWindow = False
            .StartInfo.FileName = SFile
            .Start()

        End With
        t = Nothing

    End Sub
    ''' <summary>
    ''' Right-pads to iLength with the first character of padChar; longer strings come back whole,
    ''' not cut, and Nothing counts as empty.
    ''' </summary>
    Public Function PadString(iString As String, iLength As Integer, padChar As String) As String
        Dim iPadC As Integer

        If IsNothing(iString) Then iString = ""
        iPadC = iLength - iString.Length
        PadString = iString
        If iPadC > 0 Then
            PadString &= StrDup(iPadC, padChar)
        End If

    End Function
    ''' <summary>
    ''' Puts half the padding, rounded down, on the left and the rest on the right: "ab" to length 7
    ''' gets 2 left and 3 right. A shortfall of one character adds no padding.
    ''' </summary>
    Public Function CenterString(iString As String, iLength As Integer, padChar As String) As String
        Dim iPadC As Integer
        iPadC = iLength - iString.Length
        CenterString = iString
        If iPadC > 1 Then
            CenterString = StrDup(iPadC \ 2, padChar) & iString
            If CenterString.Length < iLength Then CenterString &= StrDup(iLength - CenterString.Length, padChar)
        End If

    End Function
    ''' <summary>
    ''' Splits on commas outside double quotes and drops the quote characters. Items start at index
    ''' 1; slot 0 stays Nothing. An empty final field is not added, so "a,b," yields two items while
    ''' "a,,b" keeps the empty middle one.
    ''' </summary>
    Public Function CSVItemsToArray(iString As String) As String()

        Dim iStr As String
        Dim oArr As String()
        Dim I As Integer
        Dim iChar As String
        Dim IsInString As Boolean

        ReDim oArr(0)

        iStr = ""
        IsInString = False
        For I = 1 To iString.Length
            iChar = Mid(iString, I, 1)
            If iChar = """" Then
                If IsInString Then
                    IsInString = False
                Else
                    IsInString = True
                End If
            ElseIf iChar = "," Then
                If Not IsInString Then
                    ReDim Preserve oArr(oArr.Length)
                    oArr(UBound(oArr)) = iStr
                    iStr = ""
                Else
                    iStr &= iChar
                End If
            Else
                iStr &= iChar
            End If
        Next
        If iStr <> "" Then
            ReDim Preserve oArr(oArr.Length)
            oArr(UBound(oArr)) = iStr
        End If
        Return oArr

    End Function
    ''' <summary>
    ''' Quotes every item from the lower bound, so passing CSVItemsToArray's result adds a leading
    ''' empty quoted field for its slot 0.
    ''' </summary>
    Public Function ArrayToCSV(iItems() As String) As String
        Dim iC As Integer
        Dim iStr As String

        iStr = ""
        For iC = LBound(iItems) To UBound(iItems)
            iStr &= """" & iItems(iC) & """"
            If iC < UBound(iItems) Then iStr &= ","
        Next

        Return iStr
    End Function
    Public Function CleanupFolder(strFolderPath As String, strFilter As String, iMaxFiles As Integer) As Integer

        ' On an error, such as a missing folder, it logs and returns 0, not the number deleted so
        ' far.
        On Error GoTo LocalError

        Dim strOldestFileName As String
        Dim dOldestFileTime As Date

        Dim iFileCount As Integer

        iFileCount = 0
LLoop:
        ' Deletes the file with the oldest last-write time, one per pass, until no more than
        ' iMaxFiles match, or until a file cannot be deleted. Returns the number of files deleted.
        If Directory.GetFiles(strFolderPath, strFilter).Count > iMaxFiles Then
            strOldestFileName = ""
            dOldestFileTime = Date.MaxValue
            For Each strFilename In Directory.GetFiles(strFolderPath, strFilter)
                If File.GetLastWriteTime(strFilename) < dOldestFileTime Then
                    dOldestFileTime = File.GetLastWriteTime(strFilename)
                    strOldestFileName = strFilename
                End If
            Next

            If strOldestFileName <> "" Then
                ' Stops once a delete fails, rather than picking the same oldest file again.
                If Not MyFileDelete(strOldestFileName) Then Return iFileCount
                iFileCount += 1
            End If
            GoTo LLoop
        End If
        Return iFileCount
LocalError:
        AddToLog("Error in CleanupFolder:  " & Err.Number & " - " & Err.Description)

    End Function
    ''' <summary>
    ''' Fills the shared frmInputBox, positions it by startPosition (Manual calls
    ''' RestoreFormPosition; other values leave it where it is), shows it modally and reads Response
    ''' after it closes.
    ''' </summary>
    Public Function MyInputBox(strPrompt As String, strTitle As String, strDefaultVal As String, startPosition As FormStartPosition, Optional iTimeout As Integer = 60000) As String

        With frmInputBox
            .PromptMessage = strPrompt
            .TitleMessage = strTitle
            .DefaultValue = strDefaultVal
            .Timeout = iTimeout

            Select Case startPosition
                Case FormStartPosition.CenterScreen
                    FormCenterOnScreen(frmInputBox)
                Case FormStartPosition.CenterParent
                    FormCenterOnForm(FrmMain, frmInputBox)
                Case FormStartPosition.Manual
                    RestoreFormPosition(frmInputBox)
            End Select

            .ShowDialog()
        End With
        Return frmInputBox.Response

    End Function

    ''' <summary>
    ''' Same pattern as MyInputBox, using frmMsgBox and its Buttons setting.
    ''' </summary>
    Public Function MyMsgBox(strPrompt As String, Buttons As MsgBoxStyle, strTitle As String, startPosition As FormStartPosition, Optional iTimeout As Integer = 60000) As MsgBoxResult

        With frmMsgBox
            .PromptMessage = strPrompt
            .TitleMessage = strTitle
            .Buttons = Buttons
            .Timeout = iTimeout

            Select Case startPosition
                Case FormStartPosition.CenterScreen
                    FormCenterOnScreen(frmMsgBox)
                Case FormStartPosition.CenterParent
                    FormCenterOnForm(FrmMain, frmMsgBox)
                Case FormStartPosition.Manual
                    RestoreFormPosition(frmMsgBox)
            End Select

            .ShowDialog()
        End With

        Return frmMsgBox.Response

    End Function
    ''' <summary>
    ''' Tries the delete four times in a row with no pause, returning True on the first success; a
    ''' missing file returns False at once, the same as a file that would not delete.
    ''' </summary>
    Public Function MyFileDelete(iPath As String) As Boolean
        Dim iC As Integer

        If Not File.Exists(iPath) Then Return False

        For iC = 0 To 3
            Try
                File.Delete(iPath)
                Return True
            Catch ex As Exception
            End Try
        Next
        Return False

    End Function


End Module
