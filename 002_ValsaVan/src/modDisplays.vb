' Saves and restores each form's position, size and window state with GetSetting and SaveSetting
' under section "Display", keyed by the lowercased form name plus a suffix. Alongside the bounds
' it stores a fingerprint of the monitor setup as "count,width,height". When the current setup has
' fewer displays, or a different total size, than the stored fingerprint, both save and restore
' swap the bounds for a centred default on the primary screen. SaveFormPosition reads the stored
' fingerprint before it writes the new one, so the comparison always uses the previous save.
Imports System.Runtime.InteropServices
Imports System.Windows

Module modDisplays

    ''' <summary>
    ''' Fingerprint of the monitor setup: the number of screens, the sum of all screen widths and
    ''' the sum of all screen heights.
    ''' </summary>
    Structure DisplayInfoStruct
        Dim NumDisplays, Width, Height As Integer
    End Structure

    Public Sub SaveFormPosition(ByRef myForm As Windows.Forms.Form)

        Dim DSize As DisplayInfoStruct
        Dim fForm As String = myForm.Name.ToLower
        ' Bounds are kept as strings because the settings store and GetDefaultFormPosition both
        ' pass them as strings.
        Dim FLeft As String = myForm.Left
        Dim FTop As String = myForm.Top
        Dim FWidth As String = myForm.Width
        Dim FHeight As String = myForm.Height

        ' An unnamed form would have no distinct keys, so nothing is saved for it.
        If fForm = "" Then Exit Sub

        ' When no fingerprint is stored yet, the default is the current setup, so the comparison
        ' below finds no change.
        DSize = StringToDisplay(GetSetting(RegT, "Display", fForm & "_display", DisplayToString(CurrentDisplay())))
        ' Example: stored "2,3840,2160" and now one 1920x1080 screen gives 1 < 2, so the centred
        ' default is written instead of the current bounds.
        If CurrentDisplay().NumDisplays < DSize.NumDisplays Or CurrentDisplay.Width <> DSize.Width Or CurrentDisplay.Height <> DSize.Height Then
            GetDefaultFormPosition(myForm, FLeft, FTop, FWidth, FHeight)
        End If
        SaveSetting(RegT, "Display", fForm & "_state", myForm.WindowState.ToString)
        SaveSetting(RegT, "Display", fForm & "_display", DisplayToString(CurrentDisplay()))

        ' The state is always saved, but the bounds only in Normal state, so a minimised or
        ' maximised form keeps its last normal bounds.
        If myForm.WindowState = FormWindowState.Normal Then
            SaveSetting(RegT, "Display", fForm & "_left", FLeft)
            SaveSetting(RegT, "Display", fForm & "_width", FWidth)
            SaveSetting(RegT, "Display", fForm & "_top", FTop)
            SaveSetting(RegT, "Display", fForm & "_height", FHeight)
        End If
    End Sub

    Public Sub RestoreFormPosition(ByRef myForm As Windows.Forms.Form)
        Dim DSize As DisplayInfoStruct
        Dim fForm As String = myForm.Name.ToLower
        Dim FLeft As String = GetSetting(RegT, "Display", fForm & "_left", "")
        Dim FTop As String = GetSetting(RegT, "Display", fForm & "_top", "")
        Dim FWidth As String = GetSetting(RegT, "Display", fForm & "_width", "")
        Dim FHeight As String = GetSetting(RegT, "Display", fForm & "_height", "")
        Dim FState As String = GetSetting(RegT, "Display", fForm & "_state", FormWindowState.Normal.ToString)

        DSize = StringToDisplay(GetSetting(RegT, "Display", fForm & "_display", DisplayToString(CurrentDisplay())))

        ' An unnamed form or any missing bound falls back to the centred default.
        If fForm = "" Or FLeft = "" Or FTop = "" Or FWidth = "" Or FHeight = "" Then
            GetDefaultFormPosition(myForm, FLeft, FTop, FWidth, FHeight)
        End If

        If CurrentDisplay().NumDisplays < DSize.NumDisplays Or CurrentDisplay.Width <> DSize.Width Or CurrentDisplay.Height <> DSize.Height Then
            GetDefaultFormPosition(myForm, FLeft, FTop, FWidth, FHeight)
        End If

        myForm.Left = FLeft
        myForm.Top = FTop
        myForm.Width = FWidth
        myForm.Height = FHeight
        ' The stored state name is parsed back into FormWindowState; a missing value defaults to
        ' "Normal".
        myForm.WindowState = CInt([Enum].Parse(GetType(FormWindowState), FState))
    End Sub

    ''' <summary>
    ''' Centres the form's current size on the primary screen and returns the values through the
    ''' ByRef strings. Example: a 1920-wide screen and an 800-wide form give a left of 560. The
    ''' width and height come back one larger than the form's size, because the string is converted
    ''' back to a number before 1 is added.
    ''' </summary>
    Public Sub GetDefaultFormPosition(ByRef myForm As Windows.Forms.Form, ByRef fLeft As String, ByRef fTop As String, ByRef fWidth As String, ByRef fHeight As String)
        Dim mWidth As Integer = Screen.PrimaryScreen.Bounds.Width
        Dim mHeight As Integer = Screen.PrimaryScreen.Bounds.Height

        fLeft = mWidth / 2.0# - myForm.Width / 2.0#
        fTop = mHeight / 2.0# - myForm.Height / 2.0#

        fWidth = CStr(myForm.Width) + 1
        fHeight = CStr(myForm.Height) + 1
    End Sub

    ''' <summary>
    ''' Example: two 1920x1080 screens give NumDisplays 2, Width 3840 and Height 2160.
    ''' </summary>
    Public Function CurrentDisplay() As DisplayInfoStruct
        Dim tWidth As Integer = 0
        Dim tHeight As Integer = 0

        For Each DScrn As Screen In Screen.AllScreens
            tWidth += DScrn.Bounds.Width
            tHeight += DScrn.Bounds.Height
        Next

        CurrentDisplay.NumDisplays = Screen.AllScreens.Length
        CurrentDisplay.Width = tWidth
        CurrentDisplay.Height = tHeight

    End Function

    Private Function DisplayToString(iDisplay As DisplayInfoStruct) As String
        DisplayToString = iDisplay.NumDisplays & ","
        DisplayToString &= iDisplay.Width & ","
        DisplayToString &= iDisplay.Height
    End Function

    ''' <summary>
    ''' Inverse of DisplayToString. Text without exactly three comma-separated fields yields the
    ''' current setup, so such a value never forces the default position.
    ''' </summary>
    Private Function StringToDisplay(iString As String) As DisplayInfoStruct
        Dim TempArray() As String = Split(iString, ",")

        If TempArray.Length = 3 Then
            StringToDisplay.NumDisplays = TempArray(0)
            StringToDisplay.Width = TempArray(1)
            StringToDisplay.Height = TempArray(2)
        Else
            StringToDisplay.NumDisplays = CurrentDisplay().NumDisplays
            StringToDisplay.Width = CurrentDisplay().Width
            StringToDisplay.Height = CurrentDisplay().Height
        End If
    End Function

End Module
