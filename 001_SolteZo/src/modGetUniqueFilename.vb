Imports System.IO

Module modGetUniqueFilename

    ''' <summary>
    ''' Applies IncrementFileName until File.Exists is false. On a runtime error, control jumps to
    ''' Error1 and the function returns Nothing.
    ''' </summary>
    Public Function GetUniqueFileName(ByVal fPath As String) As String
        Dim filePath As String = fPath
        On Error GoTo Error1
        Do While File.Exists(filePath)
            filePath = IncrementFileName(filePath)
        Loop
        Return filePath
Error1:
    End Function

    ''' <summary>
    ''' Builds the next name from the last underscore; "report.txt" gives "report_001.txt". For
    ''' "report_001.txt", GetValue reads "001." (the dot is in its set), so lc is 1 and fLoc moves
    ''' to 12, past the extension start. The text up to the underscore plus "002" then gives
    ''' "report_002.txt".
    ''' </summary>
    Private Function IncrementFileName(ByVal fPath As String) As String
        Dim pName As String = GetFilePath(fPath)
        Dim fName As String = GetFileName(fPath)
        Dim fExt As String = GetFileExtension(fName)
        Dim fName2 As String = ""
        Dim lc As Integer       ' LAST COUNT

        Dim fLoc As Integer = InStrRev(fName, "_")
        If pName <> "" Then fName2 = pName & "\"
        If fExt <> "" Then fExt = "." & fExt
        If fLoc > 0 Then
            ' Keeps the underscore position because GetValue overwrites fLoc ByRef.
            Dim fLoc2 As Integer = fLoc
            lc = CInt(GetValue(fName, fLoc))
            ' When no number follows, as in "my_file.txt" where Val(".") is 0, the result is
            ' "my_file_001.txt".
            If lc = 0 Or fLoc <= Len(fName) - Len(fExt) Then
                fName2 &= Left(fName, Len(fName) - Len(fExt)) & "_001" & fExt
            Else
                fName2 &= Left(fName, fLoc2) & Format(lc + 1, "000") & fExt
            End If
        Else
            fName2 &= Left(fName, Len(fName) - Len(fExt)) & "_001" & fExt
        End If
        Return fName2

    End Function

    ''' <summary>
    ''' "C:\a\b.txt" gives "C:\a"; a path whose only backslash is first gives "".
    ''' </summary>
    Public Function GetFilePath(ByVal SrcPath As String) As String
        Dim Loc As Integer = InStrRev(SrcPath, "\")
        If Loc > 1 Then
            Return SrcPath.Substring(0, Loc - 1)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' No backslash, or a trailing one, returns the input unchanged.
    ''' </summary>
    Public Function GetFileName(ByVal SrcPath As String) As String
        Dim Loc As Integer = InStrRev(SrcPath, "\")
        If Loc > 0 And Loc < Len(SrcPath) Then
            Return SrcPath.Substring(Loc)
        Else
            Return SrcPath
        End If
    End Function

    ''' <summary>
    ''' Extension without its dot, from the last dot: "a.tar.gz" gives "gz"; a trailing dot gives
    ''' "".
    ''' </summary>
    Public Function GetFileExtension(ByVal SrcPath As String) As String
        Dim Loc As Integer = InStrRev(SrcPath, ".")
        If Loc > 0 And Loc < Len(SrcPath) Then
            Return SrcPath.Substring(Loc)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Cuts at the last dot anywhere, even inside a folder name.
    ''' </summary>
    Public Function RemoveFileExtension(ByVal SrcPath As String) As String
        Dim Loc As Integer = InStrRev(SrcPath, ".")
        If Loc > 0 Then
            Return SrcPath.Substring(0, Loc - 1)
        Else
            Return SrcPath
        End If
    End Function


    ''' <summary>
    ''' Skips characters outside "0123456789-+." until a run starts, then collects it. Lp is left
    ''' just after the run, or at Len+1. An Lp outside the string returns 0 and leaves Lp unchanged.
    ''' </summary>
    Private Function GetValue(ByVal iString As String, ByRef Lp As Integer) As Double
        ' EXTRACT NUMBER FROM A STRING (SAME AS VAL() IN LEGACY BASIC)
        Dim tString As String = ""
        Dim qstr As String
        Dim Lp2 As Integer

        If Lp < 1 Or Lp > Len(iString) Then Return 0

        For Lp2 = Lp To Len(iString)
            qstr = Mid(iString, Lp2, 1)
            If InStr(1, "0123456789-+.", qstr) > 0 Then
                tString &= qstr
            Else
                If tString <> "" Then Exit For
            End If
        Next Lp2
        Lp = Lp2
        Return Val(tString)

    End Function

End Module
