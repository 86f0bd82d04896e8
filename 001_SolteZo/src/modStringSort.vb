' Provides case-insensitive bubble sorts for license records and for plain string arrays. Both
' treat index 0 as unused and sort from index 1 to the upper bound. SortKeyTable works on a copy
' and returns a new array, while SortStringArray reorders the caller's array in place. Both decide
' each swap through CompareStrings, which reports whether its first argument sorts before its
' second.
Option Explicit On

Module modStringSort

    ' sorts the indicated column
    ' if bSortOrder =  True  sort ascending
    ' if bSortOrder =  False  sort descending
    Public Function SortKeyTable(iKeys() As EvnoLioLicense, iCol As Int32, bSortOrder As Boolean) As EvnoLioLicense()

        Dim i As Int32
        Dim cntr As Int32
        Dim sString1 As String
        Dim sString2 As String
        Dim bChange As Boolean
        Dim KeySort As EvnoLioLicense
        Dim TempKeys() As EvnoLioLicense
        Dim NewKeys() As EvnoLioLicense
        Dim cntr2 As Integer

        ' Sorting a clone leaves the caller's array order untouched; because the records are
        ' structures, the clone holds its own copies of them.
        TempKeys = iKeys.Clone
        ' *** sort ascending...
        Do
            bChange = False
            ' Compares neighbours i and i+1 from 1 up to UBound, so slot 0 never moves.
            For i = 1 To UBound(iKeys) - 1
                Select Case iCol
                    Case 0
                        sString1 = TempKeys(i).KeyName
                        sString2 = TempKeys(i + 1).KeyName
                    Case 1
                        sString1 = TempKeys(i).KeySerial
                        sString2 = TempKeys(i + 1).KeySerial
                    Case 2
                        sString1 = TempKeys(i).Product
                        sString2 = TempKeys(i + 1).Product
                    Case 3
                        ' Status is an enum, so its numeric value becomes the compared text; for
                        ' example, AVAILABLE sorts as "2".
                        sString1 = TempKeys(i).Status
                        sString2 = TempKeys(i + 1).Status
                    Case 4
                        sString1 = TempKeys(i).ClientName
                        sString2 = TempKeys(i + 1).ClientName
                    ' An unknown column compares "" with "", which never swaps, so the records
                    ' come back in their original order.
                    Case Else
                        sString1 = ""
                        sString2 = ""
                End Select

                ' Swaps when the next item sorts before the current one. Passes repeat until one
                ' makes no swap, which leaves the array in ascending order.
                If CompareStrings(sString2, sString1) = True Then
                    KeySort = TempKeys(i)
                    TempKeys(i) = TempKeys(i + 1)
                    TempKeys(i + 1) = KeySort
                    bChange = True
                End If
            Next
        Loop While bChange = True

        ' *** return in origianl order or descending order
        If bSortOrder = True Then
            Return TempKeys
        Else

            ' Descending order is built by copying the ascending result backwards into a fresh
            ' array whose slot 0 is left empty.
            ReDim NewKeys(0)
            cntr2 = 0
            For cntr = UBound(TempKeys) To 1 Step -1
                cntr2 += 1
                ReDim Preserve NewKeys(cntr2)
                NewKeys(cntr2) = TempKeys(cntr)
            Next

            Return NewKeys
        End If

    End Function


    ' sorts the indicated string array
    ' if bSortOrder =  True  sort ascending
    ' if bSortOrder =  False  sort descending
    Public Sub SortStringArray(vAry() As String, bSortOrder As Boolean)

        Dim i As Integer
        Dim tHoldVal As String
        Dim bChange As Boolean

        ' *** sort ascending...
        Do
            bChange = False
            ' An array with UBound below 2 has no pair to compare and is left unchanged.
            For i = 1 To UBound(vAry) - 1
                ' In ascending mode, items swap when the next one sorts first; in descending mode,
                ' they swap when the current one sorts first.
                If bSortOrder = True Then
                    If CompareStrings(vAry(i + 1), vAry(i)) = True Then
                        tHoldVal = vAry(i)
                        vAry(i) = vAry(i + 1)
                        vAry(i + 1) = tHoldVal
                        bChange = True
                    End If
                Else
                    If CompareStrings(vAry(i), vAry(i + 1)) = True Then
                        tHoldVal = vAry(i)
                        vAry(i) = vAry(i + 1)
                        vAry(i + 1) = tHoldVal
                        bChange = True
                    End If
                End If

            Next
        Loop While bChange = True


        Exit Sub

    End Sub


    ''' <summary>
    ''' Returns True when String1 sorts before String2, comparing uppercased characters by code one
    ''' position at a time. When one string is a prefix of the other, the shorter sorts first:
    ''' ("AB", "abc") gives True and ("abc", "AB") gives False.
    ''' </summary>
    Private Function CompareStrings(String1 As String, String2 As String) As Boolean

        Dim I As Int32
        Dim C1 As Int32
        Dim C2 As Int32

        If Len(String1) < Len(String2) Then
            For I = 1 To Len(String1)
                C1 = AscW(UCase$(Mid(String1, I, 1)))
                C2 = AscW(UCase$(Mid(String2, I, 1)))
                If C1 < C2 Then
                    Return True  ' *** switch the item
                End If
                If C2 < C1 Then
                    Return False
                End If
            Next I
            ' Every character of the shorter String1 matched, so String1 is a prefix of String2
            ' and comes first.
            Return True  ' *** switch the item
        ElseIf Len(String2) < Len(String1) Then
            For I = 1 To Len(String2)
                C1 = AscW(UCase$(Mid(String1, I, 1)))
                C2 = AscW(UCase$(Mid(String2, I, 1)))
                If C1 < C2 Then
                    Return True  ' *** switch the item
                End If
                If C2 < C1 Then
                    Return False
                End If
            Next I
            ' String2 is a prefix of String1, so String1 does not come first.
            Return False
        Else

            For I = 1 To Len(String1)
                C1 = AscW(UCase$(Mid(String1, I, 1)))
                C2 = AscW(UCase$(Mid(String2, I, 1)))
                If C1 < C2 Then
                    Return True   ' *** switch the item
                End If
                If C2 < C1 Then
                    Return False
                End If
            Next I
            Return False  ' *** both strings are equal.. do not swap
        End If

    End Function

End Module
