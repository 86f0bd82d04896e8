Imports System.Management

''' <summary>
''' DeconstructKey fills the product fields, IDBase, cKey, KeyID, KeyNum and the two base-34
''' strings. GenerateSerial and GenerateProductDescription read them afterwards, so they reflect the
''' last key decoded.
''' </summary>
Module modLicenseSecurity


    ' *****************************************************
    ' *  Previous variables
    ' *  IDBase, cKey, KeyID, KeyNum, txtIDBaseN, txtCodeKeyBaseN
    ' *  UserName, Registered, KeyError, IDBase, cKey, KeyID,
    ' *  txtIDBaseN, txtCodeKeyBaseN, IDBase, KeyNum
    ' *
    ' *****************************************************
    Public UserName As String
    Public Registered As Boolean
    Public KeyError As Boolean
    Public IDBase As Integer
    Public cKey As Double
    Public KeyID As Double
    Public txtIDBaseN As String
    Public txtCodeKeyBaseN As String
    Public KeyNum As Double
    ' *****************************************************
    ' *  EvnoLio Serial Number Keys
    ' *  PCode = Product Code (01=QCNC Controller, 04=NC Plot, 05=StickFont
    ' *  PType = Product Type (01=Standard, 02=Sensor Ctrl, 04=Simulation Ctrl)
    ' *  MajorVer = Product Major Version Number      MinorVer = Product Minor Version Number
    ' *  UserID = Hashed Username
    ' *****************************************************
    Public PCode As Integer
    Public PType As Integer
    Public MajorVer As Integer
    Public MinorVer As Integer
    Public UserID As Integer
    Public SNKey As String

    ''' <summary>
    ''' Work buffer for GetEncryptKey. Bytes 0-511 hold the current 64x64 bit grid; bytes 512 onward
    ''' hold the next generation written by SetBit and ClrBit.
    ''' </summary>
    Private TableSN() As Byte
    ''' <summary>
    ''' Pi/180, converting degrees to radians for Math.Sin.
    ''' </summary>
    Private Const RadCnvt As Double = 0.017453292519943295

    ''' <summary>
    ''' Asks WMI for each logical drive's Win32_LogicalDisk object and returns the serial-number
    ''' property of drive C:, or "" if none is found. The first two characters of a root such as
    ''' "C:\" form the key.
    ''' </summary>
    Public Function GetVolumeSN() As String
        Dim DriveType() As String = {"Unknown", "NoRootDirectory", "RemoveableDisk", "LocalDisk", "NetworkDrive", "CompactDisk", "RamDisk"}
        Dim DiskList() As String = System.Environment.GetLogicalDrives
        Dim flag As Boolean = False
        For Each sDrive As String In DiskList
            Dim DriveInfo As String = "Win32_LogicalDisk='" & Strings.Left(sDrive, 2) & "'"
            Dim DSObject As ManagementObject = New ManagementObject(DriveInfo)
            For Each p As PropertyData In DSObject.Properties
                If IsNothing(p.Value) Then Continue For
                ' The flag stays set once the C: caption is seen, so the first serial-number
                ' property read afterwards is returned.
                If p.Name.ToUpper.Contains("CAPTION") Then
                    If p.Value.ToString = "C:" Then flag = True
                End If
                If p.Name.ToUpper.Contains("SERIALNUMBER") Then
                    If flag Then Return (p.Value.ToString)
                End If
            Next
        Next
        Return ""
    End Function

    ''' <summary>
    ''' XORs each character with a character of eKeyStr and writes two lower-case hex digits per
    ''' result, separated by spaces, so n characters give 3n-1. The start offset comes from the
    ''' length: for 5 characters, Sin(20 degrees)*256 = 87.56 truncates to 87. The 88th key
    ''' character is used first, wrapping after the 256th.
    ''' </summary>
    Public Function ESTR(ByVal strString As String) As String

        Dim xLp As Integer
        Dim matchingval As Integer
        Dim eString As String = ""
        Dim hexString As String

        matchingval = CInt(Math.Abs(Fix(Math.Sin(Len(strString) * 4 * RadCnvt) * 256)))
        matchingval = matchingval Mod 256
        For xLp = 1 To Len(strString)
            hexString = Hex(AscW(Mid(strString, xLp, 1)) Xor AscW(Mid(eKeyStr, matchingval + 1, 1)))
            If Len(hexString) = 1 Then hexString = "0" & hexString
            eString &= LCase(hexString)
            matchingval = (matchingval + 1) Mod 256
            If xLp < Len(strString) Then eString &= " "
        Next xLp
        Return eString

    End Function

    ''' <summary>
    ''' Reverses ESTR for results that fit two hex digits. (Len+1)/3 recovers n from 3n-1, e.g. "0a
    ''' 1b" gives 2, so the same start offset is derived. Pairs at positions 1, 4, 7... are XORed
    ''' with the same key characters.
    ''' </summary>
    Public Function USTR(ByVal strString As String) As String

        Dim xLp As Integer
        Dim matchingval As Integer
        Dim xCount As Integer = CInt((Len(strString) + 1) / 3)
        Dim hexString As String
        Dim dString As String = ""

        matchingval = CInt(Math.Abs(Fix(Math.Sin(xCount * 4 * RadCnvt) * 256)))
        matchingval = matchingval Mod 256
        xLp = 1
        Do Until xLp > xCount
            hexString = CStr(Base16To10(UCase(Mid(strString, xLp * 3 - 2, 2))))
            dString &= CChar(ChrW(CInt(CLng(hexString) Xor AscW(Mid(eKeyStr, matchingval + 1, 1)))))
            matchingval = (matchingval + 1) Mod 256
            xLp += 1
        Loop
        Return dString

    End Function

    Private Function Base10toN(ByVal v1 As Integer) As String
        Dim NBase As String = "0123456789ABCDEFGHJKLMNPQRSTUVWXYZ"
        Dim s As String = ""
        Dim bLp As Integer
        Dim bVal As Integer

        If v1 >= 1544804416 Then Return "0"
        For bLp = 5 To 0 Step -1
            ' ^ binds tighter than \, so this is the digit for 34^bLp.
            bVal = CInt(v1 \ 34 ^ bLp)
            s &= Mid(NBase, bVal + 1, 1)
            v1 -= CInt(bVal * 34 ^ bLp)
        Next bLp
        Return s

    End Function

    ''' <summary>
    ''' Reads base-34 text right to left, each digit times 34 to its position. The subtractions map
    ''' '0'-'9' to 0-9, 'A'-'H' to 10-17, 'J'-'N' to 18-22 and 'P'-'Z' to 23-33. 'I' and 'O' would
    ''' collide with 'H' and 'N', so StripKey replaces them.
    ''' </summary>
    Private Function BaseNto10(ByVal v1 As String) As Integer
        Dim retval As Integer = 0
        Dim cLp, chVal As Integer
        For cLp = 0 To Len(v1) - 1 Step 1
            chVal = Asc(Mid(v1, Len(v1) - cLp, 1))
            If chVal < 58 Then chVal -= 48
            If chVal > 78 Then chVal -= 57
            If chVal > 72 Then chVal -= 56
            If chVal > 64 Then chVal -= 55
            retval += CInt(chVal * 34 ^ cLp)
        Next
        Return retval
    End Function

    ''' <summary>
    ''' Per position, (digit of v2 minus digit of v1) mod 34, with 68 added to stay non-negative.
    ''' "A" (10) against "3" gives (3+68-10) mod 34 = 27, written "T". v1's length sets the output
    ''' length.
    ''' </summary>
    Private Function FindKeyResult(ByVal v1 As String, ByVal v2 As String) As String
        Dim rString As String = ""
        Dim v3 As Integer
        Dim v4 As Integer
        Dim v5 As Integer
        Dim cLp As Integer
        For cLp = 1 To Len(v1) Step 1
            v3 = BaseNto10(Mid(v1, cLp, 1))
            v4 = BaseNto10(Mid(v2, cLp, 1))
            v5 = (v4 + 34 * 2 - v3) Mod 34
            rString &= Right(Base10toN(v5), 1)
        Next
        Return rString
    End Function

    ''' <summary>
    ''' Sets IDBase from a fixed base plus weighted product fields. It also packs the fields into
    ''' cKey: UserID bits 0-13, PType 14-17, MinorVer 18-21, MajorVer 22-26, PCode 27-30. Packed
    ''' values of 34^6 or more give "0" from Base10toN.
    ''' </summary>
    Private Sub GenerateID(ByVal PCode As Integer, ByVal MajorVer As Integer, ByVal MinorVer As Integer, ByVal PType As Integer, ByVal UserID As Integer)
        ' *****************************************************
        ' *  Generate Key from Input Entries
        ' *  PCode = Product Code (01=QCNC Controller, 04=NC Plot, 05=StickFont
        ' *  PType = Product Type (01=Standard, 02=Sensor Ctrl, 04=Simulation Ctrl)
        ' *  MajorVer = Major Version Number, MinorVer = Minor Version Number
        ' *  User initials
        ' *  Create 6 character Base N Key
        ' *****************************************************
        ' CALCULATE IDENTIFICATION BASE NUMBER/KEY
        IDBase = 26587773
        ' Versions are added plus one, so version 0 still counts. PType 1, PCode 4, MajorVer 2,
        ' MinorVer 5 add 27+20+75+186 = 308.
        IDBase += (PType * 27)
        IDBase += (PCode * 5)
        IDBase += ((MajorVer + 1) * 25)
        IDBase += ((MinorVer + 1) * 31)
        ' CALCULATE KEY NUMBER
        cKey = (PType And 15) * 16384
        cKey += (MinorVer And 15) * 262144
        cKey += (MajorVer And 31) * 4194304
        cKey += (PCode And 15) * 134217728
        cKey += UserID And 16383
        txtCodeKeyBaseN = Base10toN(CInt(cKey))
    End Sub

    ''' <summary>
    ''' MajorVer 2 and MinorVer 5 give "v2.05". A PCode outside 4-7 leaves " v2.05" with a leading
    ''' space.
    ''' </summary>
    Public Function GenerateProductDescription() As String
        Dim tString As String = ""
        Select Case PCode
            Case 4 : tString = "EvnoLio"
            Case 5 : tString = "StickFont"
            Case 6 : tString = "StickFont Editor"
            Case 7 : tString = "SketchNC"
        End Select
        tString &= " v" & CStr(MajorVer) & "." & Format(MinorVer, "00")
        Return tString
    End Function

    ''' <summary>
    ''' From the stripped key, positions 9,7,1,4,12,8 form mCode and 2,6,11,5,10,3 form txtIDBaseN,
    ''' each of the first 12 used once; Mid yields "" past the end. Returns True only when the
    ''' decoded fields pass the range checks and the ID part matches the IDBase rebuilt from them.
    ''' </summary>
    Public Function DeconstructKey(ByVal Key As String) As Boolean
        ' *****************************************************
        ' *  Get Un-Encrypted Key Information
        ' *****************************************************
        Dim dLp As Integer
        Dim lString As String
        Dim tKey As String
        Dim mCode As String
        Dim mString As String

        ' REMOVE SPACES
        mString = StripKey(Key)
        ' DE-ENCRYPT KEY
        mCode = Mid(mString, 9, 1)
        mCode &= Mid(mString, 7, 1)
        mCode &= Mid(mString, 1, 1)
        mCode &= Mid(mString, 4, 1)
        mCode &= Mid(mString, 12, 1)
        mCode &= Mid(mString, 8, 1)
        txtIDBaseN = Mid(mString, 2, 1)
        txtIDBaseN &= Mid(mString, 6, 1)
        txtIDBaseN &= Mid(mString, 11, 1)
        txtIDBaseN &= Mid(mString, 5, 1)
        txtIDBaseN &= Mid(mString, 10, 1)
        txtIDBaseN &= Mid(mString, 3, 1)
        ' REVERSE ORDER OF ID STRING
        tKey = ""
        For dLp = Len(txtIDBaseN) To 1 Step -1
            tKey &= Mid(txtIDBaseN, dLp, 1)
        Next dLp
        ' DECRYPT KEY NUMBER USING REVERSED ID STRING
        lString = FindKeyResult(tKey, mCode)
        txtCodeKeyBaseN = FindKeyResult(txtIDBaseN, lString)
        ' GET KEY NUMBER
        cKey = BaseNto10(txtCodeKeyBaseN)

        ' *****************************************************
        ' *  Get Decoded Input Parameters from Key
        ' *****************************************************
        PCode = CInt((cKey And 2013265920L) / 134217728.0) '0x78000000
        PType = CInt((cKey And 245760L) / 16384.0) '0x0003C000
        MinorVer = CInt((cKey And 3932160L) / 262144.0) '0x003C0000
        MajorVer = CInt((cKey And 130023424L) / 4194304.0) '0x07C00000
        UserID = CInt(cKey And 16383L)
        ' *****************************************************
        ' *  Generate Key from Input Entries
        ' *****************************************************
        If PCode < 1 Or PCode > 15 Then Return False
        If PType < 1 Or PType > 15 Then Return False
        ' The ID part's value minus the recomputed IDBase must be a multiple of 14872. The
        ' quotient goes to KeyNum and the raw value to KeyID; IDBase + 29744 gives KeyNum 2.
        GenerateID(PCode, MajorVer, MinorVer, PType, UserID)
        KeyNum = BaseNto10(txtIDBaseN) - IDBase
        If KeyNum Mod 14872 = 0 Then
            KeyNum /= 14872
            KeyID = BaseNto10(txtIDBaseN)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' PCode 4, PType 1, version 2.5 start "0401-0205-". Then comes KeyID through Base10To16 with
    ''' width 8, a dash, and UserID in decimal.
    ''' </summary>
    Public Function GenerateSerial() As String
        Dim sNumber As String = ""
        sNumber &= Format(PCode, "00")
        sNumber &= Format(PType, "00") & "-"
        sNumber &= Format(MajorVer, "00")
        sNumber &= Format(MinorVer, "00") & "-"
        sNumber &= Base10To16(KeyID, 8) & "-"
        sNumber &= CStr(UserID)
        Return sNumber
    End Function

    Public Function StripKey(ByVal Key As String) As String
        ' STRIP NON-VALID CHARACTERS FROM KEY STRING
        Dim Lp As Integer
        Dim iString As String = Key.ToUpper
        Dim qString As String = ""
        Dim nString As String

        iString = Replace(iString, "O", "0") 'REPLACE LETTER O WITH ZERO
        iString = Replace(iString, "I", "1") 'REPLACE LETTER I WITH ONE
        For Lp = 1 To Len(iString)
            nString = Mid(iString, Lp, 1)
            If InStr("ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789", nString) > 0 Then qString &= nString
        Next Lp
        Return qString

    End Function


    ''' <summary>
    ''' Sums each derived character code times its position and keeps the low 14 bits, to fit the
    ''' UserID field; codes 65 and 66 give 197. An empty name makes xLp Mod 0 throw in
    ''' GetEncryptKey.
    ''' </summary>
    Public Function GetUserID(ByVal UserName As String) As Integer
        Dim eString As String
        Dim Lp As Integer
        Dim mSum As Integer

        eString = GetEncryptKey(UserName, Len(UserName))
        mSum = 0
        For Lp = 1 To Len(UserName)
            mSum += (Asc(Mid(eString, Lp, 1)) * Lp)
        Next Lp
        Return CInt(mSum And 16383L)

    End Function

    ''' <summary>
    ''' Fills bytes 0-511 by repeating SeedVal and runs one Game of Life step. The first KeyLen
    ''' bytes are XORed with that next generation, then each output byte with a pseudo-random byte.
    ''' The final loop includes KeyLen, so KeyLen+1 characters are returned.
    ''' </summary>
    Public Function GetEncryptKey(ByVal SeedVal As String, ByVal KeyLen As Integer) As String
        ReDim TableSN(1024)
        ' Capped because only 512 seed bytes exist.
        If KeyLen > 512 Then KeyLen = 512
        Dim pass As Double
        Dim eString As String
        Dim xLp As Integer

        For xLp = 0 To 511
            TableSN(xLp) = CByte(Asc(Mid(SeedVal, xLp Mod Len(SeedVal) + 1, 1)))
        Next xLp

        ' A row is 64 bits, eight bytes, so rows 0..(KeyLen-1)\8 cover KeyLen bytes; KeyLen 10
        ' runs rows 0 and 1.
        BuildNewTable((KeyLen - 1) \ 8)
        For xLp = 0 To KeyLen - 1
            TableSN(xLp) = TableSN(xLp) Xor TableSN(512 + xLp)
        Next xLp

        pass = 0
        For xLp = 1 To Len(SeedVal)
            ' Asc takes the first character of Mid's remainder, so pass starts as the sum of
            ' SeedVal's character codes.
            pass += Asc(Mid(SeedVal, xLp))
        Next xLp
        eString = ""
        For xLp = 0 To KeyLen
            ' Linear congruential step modulo 2^32 via the fractional part, exact in Double since
            ' the product stays below 2^53. Bits 16-23 of the state supply each XOR byte.
            pass = pass * 229330 + 2321905
            pass /= 4294967296.0#
            pass -= Fix(pass)
            pass *= 4294967296.0#
            eString &= Chr(TableSN(xLp) Xor (CInt(Fix(pass / 65536)) And 255))
        Next xLp
        Return eString

    End Function

    ''' <summary>
    ''' Conway's Game of Life over rows 0..iCount of a 64-column grid wrapping at every edge.
    ''' Neighbours come from the lower half and results go to the upper half, so updates never alter
    ''' later counts in the pass.
    ''' </summary>
    Private Sub BuildNewTable(ByVal iCount As Integer)

        Dim T As Integer
        Dim U As Integer
        Dim V As Integer
        Dim W As Integer
        Dim X As Integer
        Dim Y As Integer
        Dim Z As Integer

        For V = 0 To iCount
            If V = 0 Then W = 63 Else W = V - 1
            Z = (V + 1) And 63
            For U = 0 To 63
                If U = 0 Then X = 63 Else X = U - 1
                Y = (U + 1) And 63

                '     Count the number on bits surrounding the U,V bit in the table
                T = 0
                If TestBit(W, X) Then T += 1
                If TestBit(W, U) Then T += 1
                If TestBit(W, Y) Then T += 1
                If TestBit(V, X) Then T += 1
                If TestBit(V, Y) Then T += 1
                If TestBit(Z, X) Then T += 1
                If TestBit(Z, U) Then T += 1
                If TestBit(Z, Y) Then T += 1

                '     if we have an on-bit, and only 2 or 3 surrounding bits are on, leave bit on
                '     if we have an off-bit, and 3 surrounding bits are on, turn the bit on
                '     in all other cases turn off the bit
                If TestBit(V, U) Then
                    If T = 2 Or T = 3 Then SetBit(V, U) Else ClrBit(V, U)
                Else
                    If T = 3 Then SetBit(V, U) Else ClrBit(V, U)
                End If
            Next U
        Next V

    End Sub

    ''' <summary>
    ''' Bit index is 64*row+column, byte P\8, bit P And 7, read from the lower half. Row 1, column
    ''' 10 gives P 74, byte 9, mask 4.
    ''' </summary>
    Private Function TestBit(ByVal p1 As Integer, ByVal p2 As Integer) As Boolean
        Dim P As Integer
        P = 64 * p1 + p2
        Dim tMask As Integer = CInt(2 ^ (P And 7)) ' Compute the bit mask
        P = P \ 8 ' Compute the byte position (8 bits per byte)
        tMask = (tMask And TableSN(P)) ' Test the bit
        Return (tMask <> 0)
    End Function

    ''' <summary>
    ''' Same indexing as TestBit, but writes into the upper half at offset 512.
    ''' </summary>
    Private Sub SetBit(ByVal p2 As Integer, ByVal p3 As Integer)
        Dim P As Integer
        P = 64 * p2 + p3
        Dim blah As Integer = P And 7 ' Compute the bit position
        P = P \ 8 ' Compute the byte position
        Dim tMask As Integer = CInt(2 ^ blah)
        blah = TableSN(512 + P)
        blah = (blah Or tMask)
        TableSN(512 + P) = CByte(blah)
    End Sub

    Private Sub ClrBit(ByVal p2 As Integer, ByVal p3 As Integer)
        Dim P As Integer
        P = 64 * p2 + p3
        Dim blah As Integer = P And 7 ' Compute the bit position
        P = P \ 8 ' Compute the byte position
        ' Not of the single-bit mask keeps every other bit, so the And clears only the chosen one.
        Dim tMask As Integer = CInt(Not CLng(2 ^ blah))
        blah = TableSN(512 + P)
        blah = (blah And tMask)
        TableSN(512 + P) = CByte(blah)
    End Sub


End Module
