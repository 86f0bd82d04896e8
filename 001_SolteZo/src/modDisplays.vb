Imports System.Windows.Forms

''' <summary>
''' Form placement helpers that store window bounds and state through GetSetting/SaveSetting under
''' RegT, section "Display". Each key is the form's lower-cased Name plus a suffix such as "_left"
''' or "_state".
''' </summary>
Module modDisplays

#Region " DISPLAY ROUTINES "

    ''' <summary>
    ''' A display signature is saved beside each form's bounds. Stored bounds are discarded when it
    ''' shows fewer displays now, or a different total width or height.
    ''' </summary>
    Public Structure DisplayInfoStruct
        Dim NumDisplays As Integer
        Dim Width As Integer
        Dim Height As Integer
    End Structure

    ''' <summary>
    ''' The window state is saved every time, but the four bounds only while the state is Normal, so
    ''' a maximized form keeps the bounds of its last normal save. If the signature stored at the
    ''' previous save no longer matches, centered bounds are saved instead of the form's own.
    ''' </summary>
    Public Sub SaveFormPosition(ByRef myForm As Form)

        Dim KeyName As String
        Dim cDisplay As DisplayInfoStruct

        ' Name and bounds are captured before the blank-name test. The bounds are held as strings,
        ' converted implicitly from Integer, so the centering overload can overwrite them in
        ' place.
        KeyName = myForm.Name.ToLower       ' GET FORM NAME
        ' GET FORM SIZE/LOCATION
        Dim mLeft As String = myForm.Left
        Dim mTop As String = myForm.Top
        Dim mWidth As String = myForm.Width
        Dim mHeight As String = myForm.Height
        ' With a blank name nothing is written, neither state nor signature.
        If KeyName = "" Then Exit Sub       ' EXIT ON BLANK KEY NAME

        ' GET CURRENT DISPLAY SETTING
        cDisplay = StringToDisplay(GetSetting(RegT, "Display", KeyName & "_display", DisplayToString(CurrentDisplay)))
        ' CHECK FOR DISPLAY/RESOLUTION CHANGE
        If CurrentDisplay.NumDisplays < cDisplay.NumDisplays Or CurrentDisplay.Width <> cDisplay.Width Or CurrentDisplay.Height <> cDisplay.Height Then
            ' Only the strings change; the form itself is not moved.
            FormCenterOnScreen(myForm, mLeft, mTop, mWidth, mHeight)
        End If
        SaveSetting(RegT, "Display", KeyName & "_state", myForm.WindowState.ToString)
        ' The current signature is written after the comparison, so the next save or restore
        ' compares against this layout.
        SaveSetting(RegT, "Display", KeyName & "_display", DisplayToString(CurrentDisplay))
        If myForm.WindowState = FormWindowState.Normal Then
            SaveSetting(RegT, "Display", KeyName & "_left", mLeft)
            SaveSetting(RegT, "Display", KeyName & "_width", mWidth)
            SaveSetting(RegT, "Display", KeyName & "_top", mTop)
            SaveSetting(RegT, "Display", KeyName & "_height", mHeight)
        End If
    End Sub

    ''' <summary>
    ''' Reads bounds and state back, falling back to centered bounds when a bound is missing or the
    ''' signature changed. It then applies the bounds first and the window state last.
    ''' </summary>
    Public Sub RestoreFormPosition(ByRef myForm As Form)

        Dim KeyName As String
        Dim mState As String
        Dim cDisplay As DisplayInfoStruct

        KeyName = myForm.Name.ToLower
        ' The default is the current signature, so a form never saved before counts as unchanged.
        cDisplay = StringToDisplay(GetSetting(RegT, "Display", KeyName & "_display", DisplayToString(CurrentDisplay)))

        ' GET FORM POSITION, WIDTH, AND HEIGHT VALUES
        Dim mLeft As String = GetSetting(RegT, "Display", KeyName & "_left", "")
        Dim mTop As String = GetSetting(RegT, "Display", KeyName & "_top", "")
        Dim mWidth As String = GetSetting(RegT, "Display", KeyName & "_width", "")
        Dim mHeight As String = GetSetting(RegT, "Display", KeyName & "_height", "")
        ' A missing state reads as "Normal". In the next check, a missing bound (as on a first
        ' run) makes the centering overload fill all four strings, so the CInt calls below get
        ' numbers.
        mState = GetSetting(RegT, "Display", KeyName & "_state", FormWindowState.Normal.ToString)
        ' SHOULD NEVER OCCUR
        If KeyName = "" Or mLeft = "" Or mTop = "" Or mWidth = "" Or mHeight = "" Then FormCenterOnScreen(myForm, mLeft, mTop, mWidth, mHeight)
        ' CHECK FOR DISPLAY/RESOLUTION CHANGE
        If CurrentDisplay.NumDisplays < cDisplay.NumDisplays Or CurrentDisplay.Width <> cDisplay.Width Or CurrentDisplay.Height <> cDisplay.Height Then
            FormCenterOnScreen(myForm, mLeft, mTop, mWidth, mHeight)
        End If
        ' Centered strings can carry a half, e.g. "552.5" from screen width 1920 and form width
        ' 815; CInt rounds it to the even neighbour, 552.
        myForm.Left = CInt(mLeft)
        myForm.Top = CInt(mTop)
        myForm.Width = CInt(mWidth)
        myForm.Height = CInt(mHeight)
        ' The stored name, e.g. "Maximized", is parsed back into FormWindowState; a name that is
        ' not a member throws.
        myForm.WindowState = CType([Enum].Parse(GetType(FormWindowState), mState), FormWindowState)
    End Sub

    ''' <summary>
    ''' Centers on the primary screen's full bounds, not its working area or the screen the form is
    ''' on. For 1920x1080 and an 800x600 form: left 560, top 240, then the form grows to 801x601.
    ''' </summary>
    Public Sub FormCenterOnScreen(ByRef myForm As Form)

        Dim x As Integer = Screen.PrimaryScreen.Bounds.Width
        Dim y As Integer = Screen.PrimaryScreen.Bounds.Height

        myForm.Left = CInt(x / 2 - myForm.Width / 2)
        myForm.Top = CInt(y / 2 - myForm.Height / 2)
        myForm.Width = myForm.Width + 1
        myForm.Height = myForm.Height + 1

    End Sub

    ''' <summary>
    ''' Same arithmetic, but results go into the ByRef strings and the form is untouched; the halves
    ''' use Double division, so a string can end in ".5".
    ''' </summary>
    Public Sub FormCenterOnScreen(ByRef myForm As Form, ByRef fLeft As String, ByRef fTop As String, ByRef fWidth As String, ByRef fHeight As String)

        Dim x As Integer = Screen.PrimaryScreen.Bounds.Width
        Dim y As Integer = Screen.PrimaryScreen.Bounds.Height

        fLeft = CStr(x / 2 - myForm.Width / 2)
        fTop = CStr(y / 2 - myForm.Height / 2)
        fWidth = CStr(myForm.Width + 1)
        fHeight = CStr(myForm.Height + 1)

    End Sub

    ''' <summary>
    ''' Puts myForm's center over ParentForm's center. Parent at (100,100) sized 1000x800, child
    ''' 400x300: left 400, top 350; the child then grows one pixel each way.
    ''' </summary>
    Public Sub FormCenterOnForm(ByVal ParentForm As Form, ByRef myForm As Form)

        myForm.Left = CInt(ParentForm.Left + (ParentForm.Width / 2) - (myForm.Width / 2))
        myForm.Top = CInt(ParentForm.Top + (ParentForm.Height / 2) - (myForm.Height / 2))
        myForm.Width = myForm.Width + 1
        myForm.Height = myForm.Height + 1

    End Sub

    ''' <summary>
    ''' String form of FormCenterOnForm; myForm is not moved.
    ''' </summary>
    Public Sub FormCenterOnForm(ByVal ParentForm As Form, ByRef myForm As Form, ByRef fLeft As String, ByRef fTop As String, ByRef fWidth As String, ByRef fHeight As String)

        fLeft = CStr(ParentForm.Left + (ParentForm.Width / 2) - (myForm.Width / 2))
        fTop = CStr(ParentForm.Top + (ParentForm.Height / 2) - (myForm.Height / 2))
        fWidth = CStr(myForm.Width + 1)
        fHeight = CStr(myForm.Height + 1)

    End Sub

    Public Function FormOverlaps(ByVal ParentForm As Form, ByVal myForm As Form) As Boolean

        Dim p_left As Integer = ParentForm.Left
        Dim p_right As Integer = ParentForm.Left + ParentForm.Width
        Dim p_top As Integer = ParentForm.Top
        Dim p_bottom As Integer = ParentForm.Top + ParentForm.Height
        Dim m_left As Integer = myForm.Left
        Dim m_right As Integer = myForm.Left + myForm.Width
        Dim m_top As Integer = myForm.Top
        Dim m_bottom As Integer = myForm.Top + myForm.Height

        ' And binds tighter than Or, giving three cases: myForm crosses the parent's top edge,
        ' crosses its bottom edge, or spans its whole height. Horizontal overlap then holds unless
        ' myForm lies wholly left or right; the strict tests count touching edges as overlap.
        If m_top < p_top And m_bottom > p_top Or m_top < p_bottom And m_bottom > p_bottom Or m_top < p_top And m_bottom > p_bottom Then
            If m_right < p_left Then
                Return False
            ElseIf m_left > p_right Then
                Return False
            Else
                Return True
            End If
        ElseIf m_top >= p_top And m_top < p_bottom Then
            ' Here myForm's top lies within the parent's vertical span. Overlap needs its left
            ' edge inside the parent, or myForm crossing the parent's left or right edge.
            If m_left >= p_left And m_left < p_right Then Return True
            If m_left < p_left And m_right > p_left Then Return True
            If m_left < p_right And m_right > p_right Then Return True
        End If
        Return False

    End Function


#Region "PRIVATE FUNCTIONS"

    ' *** EXTENDED DISPLAY FUNCTIONS *** 
    Public Function CurrentDisplay() As DisplayInfoStruct
        ' Widths and heights of all screens are summed regardless of arrangement, so two 1920x1080
        ' screens side by side give 3840x2160; this is a change signature, not a desktop size.
        Dim sWidth As Integer = 0 ' WIDTH IN PIXELS OF ALL DISPLAYS COMBINED
        Dim sHeight As Integer = 0 ' HEIGHT IN PIXELS OF ALL DISPLAYS COMBINED
        Dim iDisplay As DisplayInfoStruct

        For Each scr As Screen In Screen.AllScreens
            sWidth += scr.Bounds.Width
            sHeight += scr.Bounds.Height
        Next
        iDisplay.NumDisplays = Screen.AllScreens.Length
        iDisplay.Width = sWidth
        iDisplay.Height = sHeight
        Return iDisplay
    End Function

    ''' <summary>
    ''' Serialised as "count,width,height", e.g. "2,3840,2160".
    ''' </summary>
    Private Function DisplayToString(ByVal iDisplay As DisplayInfoStruct) As String
        Dim rString As String
        rString = CStr(iDisplay.NumDisplays) & ","
        rString &= CStr(iDisplay.Width) & ","
        rString &= CStr(iDisplay.Height)
        Return rString
    End Function

    ''' <summary>
    ''' Text without exactly three comma-separated fields falls back to the current display and so
    ''' reads as no change; a non-numeric field makes CInt throw.
    ''' </summary>
    Private Function StringToDisplay(ByVal iString As String) As DisplayInfoStruct
        Dim oDisplay As DisplayInfoStruct
        Dim saList() As String = Split(iString, ",")

        If saList.Length = 3 Then
            oDisplay.NumDisplays = CInt(saList(0))
            oDisplay.Width = CInt(saList(1))
            oDisplay.Height = CInt(saList(2))
        Else
            ' Each CurrentDisplay call enumerates the screens again.
            oDisplay.NumDisplays = CurrentDisplay().NumDisplays
            oDisplay.Width = CurrentDisplay().Width
            oDisplay.Height = CurrentDisplay().Height
        End If
        Return oDisplay
    End Function

#End Region

#End Region

End Module
