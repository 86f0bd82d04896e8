''' <summary>
''' Finds a file path that does not yet exist by bumping a three-digit "_NNN" counter before the
''' extension. GetUniqueFileName loops over IncrementFileName, which splits the path with
''' GetFilePath, GetFileName and GetFileExtension and reads any counter after the last underscore
''' with GetValue. A name without a counter gets "_001"; "log_004.txt" becomes "log_005.txt".
''' </summary>
Module modGetUniqueFilename

    ''' <summary>
    ''' Returns fPath unchanged when no file exists there. Any runtime error jumps to MFDErr, and
    ''' the function then returns Nothing.
    ''' </summary>
    Public Function GetUniqueFileName(fPath As String) As String
        Dim NewPath As String = fPath
        On Error GoTo MFDErr
        Do Until Not IO.File.Exists(NewPath)
            NewPath = IncrementFileName(NewPath)
        Loop
        Return NewPath

MFDErr:
    End Function

    Private Function IncrementFileName(fPath As String) As String
        Dim fPathOnly As String = GetFilePath(fPath)
        Dim fNamePart As String = GetFileName(fPath)
        Dim fExtension As String = GetFileExtension(fNamePart)
        Dim newFileName As String = ""
        Dim p1 As Integer
        Dim jj As Integer
        Dim value As Integer


        ' locate "_" before file extension
        jj = InStrRev(fNamePart, "_")

        If fPathOnly <> "" Then newFileName = fPathOnly & "\"
        If fExtension <> "" Then fExtension = "." & fExtension
        If jj > 0 Then
            p1 = jj
            value = GetValue(fNamePart, jj)

            ' Example: for "log_004.txt", GetValue also takes the "." and stops at "t", so jj is
            ' 9, which is past 11 - 4 = 7, and the counter 4 becomes "005". For "my_log.txt" only
            ' "." is collected, its value is 0, and "_001" is appended instead.
            If value = 0 Or jj <= Len(fNamePart) - Len(fExtension) Then
                ' at this point the jj pointer is pointing at the first character after the numeric field
                newFileName &= Microsoft.VisualBasic.Left(fNamePart, Len(fNamePart) - Len(fExtension)) & "_001" & fExtension
            Else
                newFileName &= Microsoft.VisualBasic.Left(fNamePart, p1) & Format(value + 1, "000") & fExtension
            End If
        Else
            ' A name without an underscore: "log.txt" becomes "log_001.txt".
            newFileName &= Microsoft.VisualBasic.Left(fNamePart, Len(fNamePart) - Len(fExtension)) & "_001" & fExtension
        End If

        Return newFileName
    End Function

    ''' <summary>
    ''' Returns the text before the last backslash; "C:\dir\f.txt" gives "C:\dir". Without a
    ''' backslash, or with one only at the start, it returns "".
    ''' </summary>
    Function GetFilePath(ByVal SrcPath As String) As String
        Dim ix As Integer = InStrRev(SrcPath, "\")
        If ix > 1 Then
            Return SrcPath.Substring(0, ix - 1)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Returns the text after the last backslash, or the whole string when there is none or the
    ''' string ends with one.
    ''' </summary>
    Function GetFileName(ByVal SrcPath As String) As String
        Dim ix As Integer = InStrRev(SrcPath, "\")
        If ix > 0 And ix < Len(SrcPath) Then
            Return SrcPath.Substring(ix)
        Else
            Return SrcPath
        End If
    End Function

    ''' <summary>
    ''' Returns the extension without its dot, or "" when there is no dot or the dot is the last
    ''' character.
    ''' </summary>
    Function GetFileExtension(ByVal SrcPath As String) As String
        Dim ix As Integer = InStrRev(SrcPath, ".")
        If ix > 0 And ix < Len(SrcPath) Then
            Return SrcPath.Substring(ix)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' From position Lp, skips characters outside "0123456789-+.", collects the first run of
    ''' characters inside that set and converts it with Val. Lp comes back as the position where
    ''' scanning stopped. An out-of-range Lp returns 0 and leaves Lp unchanged.
    ''' </summary>
    Private Function GetValue(iString As String, ByRef Lp As Integer) As Double
        Dim ii As Integer
        Dim curChar As String
        Dim vString As String = ""
        If Lp < 1 Or Lp > Len(iString) Then
            Return 0
        End If
        For ii = Lp To Len(iString)
            curChar = Mid(iString, ii, 1)
            If InStr(1, "0123456789-+.", curChar) > 0 Then
                vString &= curChar
            Else
                If vString <> "" Then
                    Exit For
                End If
            End If
        Next
        Lp = ii
        GetValue = Val(vString)
    End Function

End Module
