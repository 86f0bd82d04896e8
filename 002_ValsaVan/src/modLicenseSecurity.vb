' Handles registration keys: decodes a twelve-character base-34 key into a product code, type,
' version and user id, then checks it against a value derived from those fields. Also encodes
' strings as space-separated hex XORed with eKeyStr, reads the C: volume serial through WMI, and
' derives a seeded key string from a bit table and a linear congruential sequence. DeconstructKey
' fills the public fields that GenerateSerial and GenerateProductDescription read, so it must run
' first. GetEncryptKey rebuilds the shared TableSN on every call.
Imports System.Management
Imports System.Math

Module modLicenseSecurity

    Public UserName As String
    Public Registered As Boolean, KeyError As Boolean
    Public IDBase As Integer
    ''' <summary>
    ''' cKey packs the fields as bits: UserID 0-13, PType 14-17, MinorVer 18-21, MajorVer 22-26 and
    ''' PCode 27-30, as written in GenerateID and masked out in DeconstructKey.
    ''' </summary>
    Public cKey, KeyID As Double
    Public txtIDBaseN, txtCodeKeyBaseN As String
    Public KeyNum As Double, PCode As Integer, PType As Integer, MajorVer As Integer, MinorVer As Integer, UserID As Integer, SNKey As String
    ''' <summary>
    ''' Bytes 0-511 hold 64 rows of 64 bits read by TestBit; bytes from 512 on receive the evolved
    ''' rows written by SetBit and ClrBit.
    ''' </summary>
    Private TableSN() As Byte

    Const RadCnvt = PI / 180# ' Degrees to radians conversion constant

    ''' <summary>
    ''' Walks every logical drive's Win32_LogicalDisk properties. A Caption of "C:" sets foundC, and
    ''' the first non-null property whose name contains SERIALNUMBER after that is returned; if none
    ''' is found the result is "".
    ''' </summary>
    Public Function GetVolumeSN() As String
        'Returns the volume serial number of the c: drive
        Dim DriveTypeStr() As String = {"Unknown", "NoRootDirectory", "RemoveableDisk", "LocalDisk", "NetworkDrive", "CompactDisk", "RamDisk"}
        Dim strDrives() As String
        Dim retVolSN As String = ""
        Dim foundC As Boolean = False

        strDrives = System.Environment.GetLogicalDrives()

        For Each strDrive As String In strDrives
            Dim sObj As String = "Win32_LogicalDisk='" & Strings.Left(strDrive, 2) & "'"

            '    get a reference to the current drive
            Dim oObj As New System.Management.ManagementObject(sObj)
            Dim oObjEnum As System.Management.PropertyDataCollection.PropertyDataEnumerator

            oObjEnum = oObj.Properties.GetEnumerator()

            'find the first drive that has the drivetype you want
            While oObjEnum.MoveNext
                Dim oObjItem As System.Management.PropertyData = oObjEnum.Current
                'check each drive for the property of interest

                If Not IsNothing(oObjItem.Value) Then
                    If oObjItem.Name.ToUpper.Contains("CAPTION") Then
                        If oObjItem.Value.ToString = "C:" Then foundC = True
                    End If

                    If oObjItem.Name.ToUpper.Contains("SERIALNUMBER") Then
                        If foundC = True Then
                            Return oObjItem.Value.ToString
                        End If
                    End If
                End If

            End While
        Next
        Return ""
    End Function

    Public Function ESTR(strString As String) As String
        Dim jj As Integer
        Dim retString As String = ""
        Dim hexString As String

        ' The start offset depends only on the length: 5 characters give sin(20°) × 256 ≈ 87.5,
        ' which truncates to 87. USTR recomputes the same offset from its group count.
        Dim eKey As Integer = Abs(Fix(Sin(Len(strString) * 4 * RadCnvt) * 256))

        eKey = eKey Mod 256

        For jj = 1 To Len(strString)
            ' XORs each character with the next character of eKeyStr, wrapping after 256
            ' positions, and writes it as lowercase hex padded to two digits.
            hexString = Hex(AscW(Mid(strString, jj, 1)) Xor AscW(Mid(eKeyStr, eKey + 1, 1)))
            If Len(hexString) = 1 Then
                hexString = "0" & hexString
            End If
            retString &= LCase(hexString)
            eKey = (eKey + 1) Mod 256
            If jj < Len(strString) Then retString &= " "
        Next

        Return retString

    End Function

    Public Function USTR(strString As String) As String
        ' ESTR writes three characters per input character except the last, so "0a 1b 2c" (8
        ' characters) gives (8 + 1) / 3 = 3 groups.
        Dim ii As Integer = (Len(strString) + 1) / 3
        Dim jj As Integer = 1
        Dim hexChar As String
        Dim retString As String = ""

        Dim eKey As Integer = Abs(Fix(Sin(ii * 4 * RadCnvt) * 256))

        eKey = eKey Mod 256

        Do Until jj > ii
            hexChar = Base16To10(UCase(Mid(strString, jj * 3 - 2, 2)))
            retString &= ChrW(CLng(hexChar) Xor AscW(Mid(eKeyStr, eKey + 1, 1)))
            eKey = (eKey + 1) Mod 256
            jj += 1
        Loop
        Return retString
    End Function

    ''' <summary>
    ''' XORs each character of AppName with the matching character from GetEncryptKey and writes the
    ''' bytes as hex, with a dash after every fourth byte except at the end. An 8-character name
    ''' gives two groups of eight hex digits.
    ''' </summary>
    Private Function GetAppNameID(AppName As String) As String
        Dim iString As String = ""
        Dim Encryptstr As String = ""
        Dim SNString As String = ""
        Dim ii As Integer = 0
        Dim jj As Integer

        Encryptstr = GetEncryptKey(AppName, Len(AppName))
        For jj = 1 To Len(AppName)
            iString &= ChrW(Asc(Mid(AppName, jj, 1)) Xor Asc(Mid(Encryptstr, jj, 1)))
        Next
        For jj = 1 To Len(AppName)
            SNString &= ConvByte(Asc(Mid(iString, jj, 1)))
            ii = ii + 1
            If ii Mod 4 = 0 And jj < Len(AppName) Then
                SNString = SNString & "-"
            End If
        Next
        Return SNString
    End Function

    Private Function ConvByte(v1 As Integer) As String
        Dim iString As String

        iString = Hex(v1)
        If iString.Length = 2 Then Return iString
        Return "0" & iString
    End Function

    Private Function Base10toN(v1 As Integer) As String
        Dim Base34 As String = "0123456789ABCDEFGHJKLMNPQRSTUVWXYZ"
        Dim msdnum As Integer
        Dim tmodv1 As Integer
        Dim tstring As String

        tstring = ""

        If v1 >= 34 ^ 6 Then Return "0"
        For i = 5 To 0 Step -1
            msdnum = Fix(v1 / (34 ^ i))
            tstring &= Mid(Base34, msdnum + 1, 1)
            v1 = v1 - (msdnum * (34 ^ i))
        Next
        Return (tstring)
    End Function

    ''' <summary>
    ''' The chained subtractions are ordered so each character is reduced once: '0'-'9' lose 48,
    ''' 'A'-'H' lose 55, 'J'-'N' lose 56 and 'P'-'Z' lose 57. This gives 0-33 in Base34 order, so
    ''' "000011" gives 35.
    ''' </summary>
    Private Function BaseNto10(v1 As String) As Integer
        Dim Base34 As String = "0123456789ABCDEFGHJKLMNPQRSTUVWXYZ"
        Dim ms, ms2, i, rNum As Integer

        rNum = 0
        For i = 0 To Len(v1) - 1
            ms = Asc(Mid(v1, Len(v1) - i, 1))
            If ms < 58 Then ms -= 48
            If ms > 78 Then ms -= 57
            If ms > 72 Then ms -= 56
            If ms > 64 Then ms -= 55
            rNum = rNum + (ms * 34 ^ i)
        Next
        Return rNum
    End Function

    ''' <summary>
    ''' Computes (v2 - v1) mod 34 digit by digit; adding 68 keeps the sum positive because each
    ''' digit is 0-33. Example: v1 "5" and v2 "2" give (2 + 68 - 5) mod 34 = 31, written "X".
    ''' Base10toN pads to six digits, so only its last digit is kept.
    ''' </summary>
    Private Function FindKeyResult(v1 As String, v2 As String) As String
        Dim Base34 As String = "0123456789ABCDEFGHJKLMNPQRSTUVWXYZ"
        Dim ms1, ms2, i, rNum As Integer
        Dim tstring As String

        tstring = ""
        For i = 1 To Len(v1)
            ms1 = BaseNto10(Mid(v1, i, 1))
            ms2 = BaseNto10(Mid(v2, i, 1))
            rNum = (ms2 + 68 - ms1) Mod 34
            tstring &= Microsoft.VisualBasic.Right(Base10toN(rNum), 1)
        Next
        Return tstring
    End Function

    ''' <summary>
    ''' Recomputes IDBase from a fixed offset plus weighted fields; DeconstructKey checks the key's
    ''' ID part against it.
    ''' </summary>
    Private Sub GenerateID(PCode As Integer, MajorVer As Integer, MinorVer As Integer, PType As Integer, UserID As Integer)
        IDBase = 26587773
        IDBase += PType * 27
        IDBase += PCode * 5
        IDBase += (MajorVer + 1) * 25
        IDBase += (MinorVer + 1) * 31

        cKey = (PType And 15) * 16384
        cKey = cKey + (MinorVer And 15) * 262144
        cKey = cKey + (MajorVer And 31) * 4194304
        cKey = cKey + (PCode And 15) * 134217728
        cKey = cKey + (UserID And 16383)
        txtCodeKeyBaseN = Base10toN(cKey)
    End Sub

    ''' <summary>
    ''' Codes 4 to 7 get a name; any other code gives only the version, e.g. " v2.05" for MajorVer 2
    ''' and MinorVer 5.
    ''' </summary>
    Public Function GenerateProductDescription() As String
        Dim tString As String = ""
        Select Case PCode
            Case 4
                tString = "EvnoLio"
            Case 5
                tString = "StickFont"
            Case 6
                tString = "StickFont Editor"
            Case 7
                tString = "SketchNC"
            Case Else
                tString = ""
        End Select
        tString &= " v" & MajorVer & "." & Format(MinorVer, "00")
        Return tString
    End Function

    ''' <summary>
    ''' Sets the public fields from a key and returns True when the key checks out; the fields stay
    ''' set even when it returns False.
    ''' </summary>
    Public Function DeconstructKey(Key As String) As Boolean
        Dim jj As Integer
        Dim vString As String
        Dim rString As String

        vString = Key
        ' Dashes, spaces and case are removed first, so the positions below count key characters
        ' only.
        vString = StripKey(vString)

        rString = Mid(vString, 9, 1)
        rString &= Mid(vString, 7, 1)
        rString &= Mid(vString, 1, 1)
        rString &= Mid(vString, 4, 1)
        rString &= Mid(vString, 12, 1)
        rString &= Mid(vString, 8, 1)


        txtIDBaseN = Mid(vString, 2, 1)
        txtIDBaseN &= Mid(vString, 6, 1)
        txtIDBaseN &= Mid(vString, 11, 1)
        txtIDBaseN &= Mid(vString, 5, 1)
        txtIDBaseN &= Mid(vString, 10, 1)
        txtIDBaseN &= Mid(vString, 3, 1)

        Dim tstring, iString2 As String
        tstring = ""
        For jj = Len(txtIDBaseN) To 1 Step -1
            tstring &= Mid(txtIDBaseN, jj, 1)
        Next
        ' Two digit-wise subtractions undo the encoding: rString minus the reversed ID, then that
        ' result minus the ID, give the packed code digits.
        iString2 = FindKeyResult(tstring, rString)
        txtCodeKeyBaseN = FindKeyResult(txtIDBaseN, iString2)
        cKey = BaseNto10(txtCodeKeyBaseN)

        ' Each mask matches a field from GenerateID, and the division shifts it down. The masked
        ' value is an exact multiple of the power, so nothing is rounded.
        PCode = (cKey And 2013265920) / 2 ^ 27
        PType = (cKey And 245760) / 2 ^ 14
        MinorVer = (cKey And 3932160) / 2 ^ 18
        MajorVer = (cKey And 130023424) / 2 ^ 22
        UserID = (cKey And 16383)

        ' A code or type of 0 is rejected.
        If PCode < 1 Or PCode > 15 Then Return False
        If PType < 1 Or PType > 15 Then Return False

        GenerateID(PCode, MajorVer, MinorVer, PType, UserID)
        ' In a valid key the ID part is IDBase plus a multiple of 14872; KeyNum keeps that
        ' multiple and KeyID keeps the full ID value.
        KeyNum = BaseNto10(txtIDBaseN) - IDBase
        If (KeyNum Mod 14872) = 0 Then
            KeyNum /= 14872
            KeyID = (BaseNto10(txtIDBaseN))
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Example: PCode 5, PType 1, MajorVer 2 and MinorVer 3 start the serial with "0501-0203-",
    ''' followed by KeyID through Base10To16 and then the UserID.
    ''' </summary>
    Public Function GenerateSerial() As String
        Dim tStr As String
        tStr = ""
        tStr = tStr & Format(PCode, "00")
        tStr = tStr & Format(PType, "00") & "-"
        tStr = tStr & Format(MajorVer, "00")
        tStr = tStr & Format(MinorVer, "00") & "-"
        tStr = tStr & Base10To16(KeyID, 8) & "-"
        tStr = tStr & CStr(UserID)
        Return tStr
    End Function

    Public Function StripKey(Key As String) As String
        Dim tString As String
        Dim rString As String
        Dim p1 As String
        Dim jj As Integer

        tString = Key.ToUpper
        rString = ""
        tString = Replace(tString, "O", "0")
        tString = Replace(tString, "I", "1")
        For jj = 1 To Len(tString)
            p1 = Mid(tString, jj, 1)
            If InStr("ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789", p1) > 0 Then
                rString &= p1
            End If
        Next
        Return rString
    End Function

    ''' <summary>
    ''' Sums GetEncryptKey's characters weighted by position and keeps 14 bits, so the result fits
    ''' the UserID field of cKey. An empty name causes a division by zero in GetEncryptKey.
    ''' </summary>
    Public Function GetUserID(UserName As String) As Integer
        Dim jj, Tval As Integer
        Dim EncryptStr As String

        EncryptStr = GetEncryptKey(UserName, Len(UserName))

        Tval = 0
        For jj = 1 To Len(UserName)
            Tval += Asc(Mid(EncryptStr, jj, 1)) * jj
        Next

        Return (Tval And 16383)
    End Function

    ''' <summary>
    ''' Returns KeyLen + 1 characters. The seed's character codes fill the table, which
    ''' BuildNewTable evolves once, and the first KeyLen bytes are XORed with the evolved bytes.
    ''' Each output character is then a table byte XORed with bits 16-23 of a linear congruential
    ''' sequence, seeded with the sum of the seed's character codes.
    ''' </summary>
    Public Function GetEncryptKey(SeedVal As String, KeyLen As Integer) As String
        Dim ii, jj As Integer
        Dim sVal As Double
        Dim rStr As String
        Dim nv As Integer

        ReDim TableSN(1024)

        If KeyLen > 512 Then KeyLen = 512

        For ii = 0 To 511
            TableSN(ii) = Asc(Mid(SeedVal, (ii Mod Len(SeedVal)) + 1, 1))
        Next

        ' Each row covers 8 bytes, so rows 0 to (KeyLen - 1) \ 8 cover every byte used; KeyLen 10
        ' evolves rows 0 and 1.
        BuildNewTable(Fix((KeyLen - 1) / 8))

        For ii = 0 To KeyLen - 1
            TableSN(ii) = TableSN(ii) Xor TableSN(512 + ii)
        Next

        sVal = 0
        For ii = 1 To Len(SeedVal)
            ' Mid without a length returns the rest of the string, and Asc takes its first
            ' character, so each character's code is added once.
            sVal += Asc(Mid(SeedVal, ii))
        Next

        rStr = ""
        For ii = 0 To KeyLen
            ' Next value = (229330 × sVal + 2321905) mod 2^32, computed in Double by dividing by
            ' 2^32 and keeping the fractional part.
            sVal = 229330.0# * sVal + 2321905.0#
            sVal = sVal / CDbl(2 ^ 32)
            sVal -= Fix(sVal)
            sVal = sVal * (2 ^ 32)
            nv = Fix(sVal / CDbl(2 ^ 16)) And 255&
            rStr &= Chr(TableSN(ii) Xor nv)
        Next

        Return rStr
    End Function

    ''' <summary>
    ''' Applies one step of a rule over rows 0 to iCount of a 64×64 grid whose edges wrap: a set bit
    ''' stays set with 2 or 3 set neighbours, and a clear bit becomes set with exactly 3. Reads come
    ''' from the source bytes and writes go to bytes 512 and up, so cells changed in this pass don't
    ''' affect their neighbours.
    ''' </summary>
    Private Sub BuildNewTable(iCount As Integer)
        Dim ii, tCount, jj, n, p, pp, nn As Integer

        For ii = 0 To iCount
            ' Row 0's upper neighbour is row 63, and And 63 wraps row 63's lower neighbour to row
            ' 0; columns wrap the same way.
            If ii = 0 Then
                p = 63
            Else
                p = ii - 1
            End If
            pp = (ii + 1) And 63

            For jj = 0 To 63
                If jj = 0 Then
                    n = 63
                Else
                    n = jj - 1
                End If
                nn = (jj + 1) And 63
                tCount = 0
                If TestBit(p, n) Then tCount += 1
                If TestBit(p, jj) Then tCount += 1
                If TestBit(p, nn) Then tCount += 1
                If TestBit(ii, n) Then tCount += 1
                If TestBit(ii, nn) Then tCount += 1
                If TestBit(pp, n) Then tCount += 1
                If TestBit(pp, jj) Then tCount += 1
                If TestBit(pp, nn) Then tCount += 1
                If TestBit(ii, jj) Then
                    If tCount = 2 Or tCount = 3 Then
                        SetBit(ii, jj)
                    Else
                        ClrBit(ii, jj)
                    End If
                Else
                    If tCount = 3 Then
                        SetBit(ii, jj)
                    Else
                        ClrBit(ii, jj)
                    End If
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' The bit index is row × 64 + column; row 1, column 10 is index 74, which is bit 2 of byte 9.
    ''' </summary>
    Private Function TestBit(p1 As Integer, p2 As Integer) As Boolean
        Dim ii, jj As Integer

        ii = p1 * (8 * 8) + p2
        jj = 2 ^ (ii And 7)
        ii = Fix(ii / 8)
        jj = jj And CInt(TableSN(ii))
        Return jj
    End Function

    ''' <summary>
    ''' Uses the same addressing as TestBit, offset to the evolved bytes that start at 512.
    ''' </summary>
    Private Sub SetBit(p2 As Integer, p3 As Integer)
        Dim ii, jj, kk As Integer

        ii = p2 * (8 * 8) + p3
        jj = ii And 7
        ii = Fix(ii / 8)
        kk = 2 ^ jj
        jj = TableSN(512 + ii)
        jj = jj Or kk
        TableSN(512 + ii) = CByte(jj)
    End Sub

    Private Sub ClrBit(p2 As Integer, p3 As Integer)
        Dim ii, jj, kk As Integer

        ii = p2 * 64 + p3
        jj = ii And 7
        ii = Fix(ii / 8)
        kk = Not (2 ^ jj)
        jj = TableSN(512 + ii)
        jj = jj And kk
        TableSN(512 + ii) = CByte(jj)
    End Sub

End Module
