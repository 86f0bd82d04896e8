Imports SolteZo.modPublics
Imports SolteZo.modMain
Imports SolteZo.modLogging
Imports System.IO
Imports System.Threading
Imports System.Runtime.InteropServices

Public Class FrmMain

    ''' <summary>
    ''' Set to True while a batch operation (import, clipboard add, remove, lock, reset) sends its
    ''' commands. While it is set, the 200 ms update-file poll and the elapsed-time timer skip their
    ''' work, so the list view is not rebuilt under the batch's loops. Each batch reloads the table
    ''' itself before clearing the flag.
    ''' </summary>
    Dim UpdateInhibit As Boolean
    ''' <summary>
    ''' Each flag filters the list view by one product code (4, 5, 6 or 7) when CMD_Get_License_File
    ''' rebuilds it. The flags are stored in the registry through CLng (-1 or 0) and read back with
    ''' Val and CBool.
    ''' </summary>
    Dim viewKey04 As Boolean, viewKey05 As Boolean, viewKey06 As Boolean, viewKey07 As Boolean
    ''' <summary>
    ''' SortColumnIndex picks the column handed to SortKeyTable. SortColumnOrder keeps one direction
    ''' flag per list view column, six entries for the six columns, so each column remembers its own
    ''' last direction. Column 0 starts True and the rest start False.
    ''' </summary>
    Dim SortColumnIndex As Integer = 0, SortColumnOrder() As Boolean = {True, False, False, False, False, False}
    ''' <summary>
    ''' Holds the time of the previous UI-update tick. It starts as the default Date value, so
    ''' SameDay fails on the first tick and the log cleanup runs once soon after startup.
    ''' </summary>
    Dim TMRLastFolderCleanup As Date

    ''' <summary>
    ''' Startup order: the single-instance check, then layout and view flags, then removal of stale
    ''' exchange files, then the first table load from the service, then pushing the listener
    ''' settings and starting the timers. On Error Resume Next means a failing step is skipped and
    ''' loading carries on with the next line.
    ''' </summary>
    Private Sub FrmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        On Error Resume Next
        If bClosing Then Exit Sub
        MessageIPtr = 1 : MessageOPtr = 1
        'ensure that only one instance of this process is active
        Dim strProcessName As String
        strProcessName = Diagnostics.Process.GetCurrentProcess.ProcessName
        Dim i As Integer
        ' The returned array includes this process, so UBound is 0 when it runs alone. Any larger
        ' value means another process with the same name exists, and End stops this copy before it
        ' touches any exchange file or shows a window.
        i = UBound(System.Diagnostics.Process.GetProcessesByName(strProcessName))
        If i > 0 Then End
        AddToLog("EvnoLio network license manager UI is starting...")
        '
        RestoreFormPosition(Me)
        '
        MyFileDelete(UICMDFile)
        MyFileDelete(UIReplyFile)
        MyFileDelete(UIUpdateFile)
        '
        lvKeys.Columns(0).Width = Val(GetSetting(RegT, "General", "Column 1", "282"))
        lvKeys.Columns(1).Width = Val(GetSetting(RegT, "General", "Column 2", "357"))
        lvKeys.Columns(2).Width = Val(GetSetting(RegT, "General", "Column 3", "144"))
        lvKeys.Columns(3).Width = Val(GetSetting(RegT, "General", "Column 4", "172"))
        lvKeys.Columns(4).Width = Val(GetSetting(RegT, "General", "Column 5", "250"))
        lvKeys.Columns(5).Width = Val(GetSetting(RegT, "General", "Column 6", "150"))
        '
        viewKey04 = CBool(Val(GetSetting(RegT, "General", "View Keys 04", "-1")))
        mnuViewEvnoLio.Checked = viewKey04
        viewKey05 = CBool(Val(GetSetting(RegT, "General", "View Keys 05", "-1")))
        mnuViewStickFont.Checked = viewKey05
        viewKey06 = CBool(Val(GetSetting(RegT, "General", "View Keys 06", "-1")))
        mnuViewStickFontEditor.Checked = viewKey06
        viewKey07 = CBool(Val(GetSetting(RegT, "General", "View Keys 07", "-1")))
        mnuViewSketchNC.Checked = viewKey07
        '
        Me.Text = MyAppVersion
        ' The form is shown before the key table is loaded, so the window and its "Connecting"
        ' status text are visible while CMD_Get_License_File blocks for up to 5 s per attempt.
        Me.Show()
        '
        lvKeys.Items.Clear()
        ' pKeys is used from index 1 up to UBound, with index 0 left unused, so ReDim to 0 stands
        ' for an empty table until the service reply fills it.
        ReDim pKeys(0)
        AddToLog("Loading key file")
        Call CMD_Get_License_File()

        '
        Call UpdateStatusBar()
        AddToLog(stStatus.Text)
        '
        AllowLicenseCheckOut = GetAllowCheckoutFlag()
        mnuLicenseAllowCheckout.Checked = AllowLicenseCheckOut
        '
        AddToLog("Getting network adapters...")
        Call GetNetworkAdapters()
        SelectedAdapter = SelectedAdapter

        AddToLog("Currently selected adapter = """ & SelectedAdapter & """")
        '
        ListenerIPAddress = ListenerIPAddress
        ' On each start, the address held in ListenerIPAddress is sent to the service, and the
        ' port number is sent the same way just below.
        SetListenerIPAddress(ListenerIPAddress)
        '
        ListenerPortNumber = ListenerPortNumber
        SetListenerPortNumber(ListenerPortNumber)
        '
        TimerEnable(TimerRefresh, 20000)
        '
        TimerEnable(tmrUIUpdateCheck, 200)
    End Sub

    ''' <summary>
    ''' Timers are stopped first so that no tick can start a service round trip during shutdown. The
    ''' handler then tells the service the UI is disconnecting, removes the exchange files, saves
    ''' layout and view flags, and flushes the log last.
    ''' </summary>
    Private Sub FrmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' FrmMain_Load checks bClosing and returns at once, so it does nothing once closing has
        ' begun.
        bClosing = True
        SaveFormPosition(Me)
        TimerRefresh.Enabled = False
        tmrElapsedTimeUpdate.Enabled = False
        tmrUIUpdateCheck.Enabled = False
        ' While minimized, the tray icon is visible (see FrmMain_Resize). Hiding it here keeps the
        ' icon from remaining in the tray after exit.
        If Me.WindowState = FormWindowState.Minimized Then
            Me.WindowState = FormWindowState.Normal
            NotifyIcon1.Visible = False
        End If
        AddToLog(MyAppVersion & " is shutting down...")
        stMsg.Text = "Application is closing..."
        sBar.Refresh()
        ' The reply is ignored. The 1000 ms timeout caps how long closing can wait on the service.
        Call WaitForServiceResponse("NCP_UI_DISCONNECT", 1000)
        MyFileDelete(UICMDFile)
        MyFileDelete(UIReplyFile)
        MyFileDelete(UIUpdateFile)

        SaveSetting(RegT, "General", "Column 1", lvKeys.Columns(0).Width)
        SaveSetting(RegT, "General", "Column 2", lvKeys.Columns(1).Width)
        SaveSetting(RegT, "General", "Column 3", lvKeys.Columns(2).Width)
        SaveSetting(RegT, "General", "Column 4", lvKeys.Columns(3).Width)
        SaveSetting(RegT, "General", "Column 5", lvKeys.Columns(4).Width)
        SaveSetting(RegT, "General", "Column 6", lvKeys.Columns(5).Width)
        ' CLng(True) is -1 and CLng(False) is 0. These are the values that Val and CBool turn back
        ' into flags in FrmMain_Load.
        SaveSetting(RegT, "General", "View Keys 04", CLng(viewKey04))
        SaveSetting(RegT, "General", "View Keys 05", CLng(viewKey05))
        SaveSetting(RegT, "General", "View Keys 06", CLng(viewKey06))
        SaveSetting(RegT, "General", "View Keys 07", CLng(viewKey07))
        '
        FlushLogMessageQueue()
    End Sub

    ''' <summary>
    ''' Minimizing hides the taskbar button and shows the tray icon instead. Any other state lays
    ''' the list view out between the menu and the status bar, using fixed margins of 25 and 40
    ''' pixels off the outer form size. For example, a 1000x700 form with a 24-pixel menu and a
    ''' 22-pixel status bar gives top 26, width 975 and height 700-26-22-40 = 612.
    ''' </summary>
    Private Sub FrmMain_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
        If Me.WindowState = FormWindowState.Minimized Then
            Me.ShowInTaskbar = False
            NotifyIcon1.Visible = True

            NotifyIcon1.BalloonTipIcon = ToolTipIcon.Info
            NotifyIcon1.BalloonTipTitle = "EvnoLio Network License Manager"
            NotifyIcon1.BalloonTipText = "EvnoLio Network License Manager is running"
            NotifyIcon1.ShowBalloonTip(2)
        Else
            Me.ShowInTaskbar = True
            NotifyIcon1.Visible = False

            lvKeys.Top = MenuStrip1.Height + 2
            lvKeys.Left = 3
            lvKeys.Width = Me.Width - 25
            lvKeys.Height = Me.Height - lvKeys.Top - sBar.Height - 40
            '
        End If
    End Sub

    ' show the toolstrip item's tag
    Private Sub StatusBarPanels_MouseEnter(sender As Object, e As EventArgs) Handles stStatus.MouseEnter,
       stListener.MouseEnter

        ' Each status panel keeps its hint text in its Tag. The late-bound sender.Tag is copied
        ' into the message panel while the mouse is over the panel.
        stMsg.Text = sender.Tag
    End Sub

    Private Sub StatusBarPanels_MouseLeave(sender As Object, e As EventArgs) Handles stStatus.MouseLeave,
      stListener.MouseLeave
        stMsg.Text = ""
    End Sub

    ''' <summary>
    ''' Both Click and DoubleClick are handled, so a single click on the tray icon already restores
    ''' the window.
    ''' </summary>
    Private Sub NotifyIcon1_DoubleClick(sender As Object, e As EventArgs) Handles NotifyIcon1.DoubleClick, NotifyIcon1.Click
        Me.WindowState = FormWindowState.Normal
        Me.ShowInTaskbar = True
        NotifyIcon1.Visible = False
    End Sub

    ''' <summary>
    ''' The whole tick, including the daily log cleanup, is skipped while UpdateInhibit is set. When
    ''' UIUpdateFile exists, the table is reloaded first and the file is deleted afterwards.
    ''' </summary>
    Private Sub TmrUIUpdateCheck_Tick(sender As Object, e As EventArgs) Handles tmrUIUpdateCheck.Tick
        If UpdateInhibit Then Exit Sub
        If File.Exists(UIUpdateFile) Then
            Call CMD_Get_License_File()
            MyFileDelete(UIUpdateFile)
        End If
        ' SameDay compares the previous tick with now, so the cleanup runs on the first tick after
        ' the date changes and on the very first tick after startup. The value returned by
        ' CleanupFolder is written to the log as the number of files removed.
        If Not SameDay(TMRLastFolderCleanup, Now) Then
            '
            ' clean up the log file(s)
            AddToLog("Cleaning up the log folder, " & CleanupFolder(strLoggingPath, "soltezo_ui_log*.txt", 10) & " files were removed ...")
            '
            ' end of log file cleanup
        End If
        ' This is updated on every tick, so the day comparison is always against the tick about
        ' 200 ms earlier, and a day change triggers exactly one cleanup.
        TMRLastFolderCleanup = Now()
    End Sub

    ''' <summary>
    ''' One handler serves every menu item and dispatches on the control's Name in upper case. If an
    ''' item is renamed in the designer, its Case string must change too, or its click silently does
    ''' nothing.
    ''' </summary>
    Private Sub Menu_Click(sender As Object, e As EventArgs) Handles mnuFileImport.Click,
      mnuFileExit.Click, mnuLicenseAdd.Click, mnuLicenseAddFromClipboard.Click,
      mnuLicenseRemove.Click, mnuLicenseReset.Click, mnuLicenseAllowCheckout.Click,
      mnuHelpFile.Click, mnuHelpAbout.Click, mnuFileExport.Click, mnuNetworkSetListenerIPAddress.Click,
      mnuNetworkSetListenerPortNumber.Click, mnuViewRefresh.Click, mnuViewEvnoLio.Click,
      mnuViewStickFont.Click, mnuViewStickFontEditor.Click, mnuViewSketchNC.Click, mnuLicenseLock.Click
        Select Case sender.Name.ToUpper
            Case "MNUFILEIMPORT"
                ImportLicenseFile()
            Case "MNUFILEEXPORT"
                ExportLicenseFile()
            Case "MNUFILEEXIT"
                Me.Close()
            Case "MNULICENSELOCK"
                LicenseLock()
            Case "MNULICENSEADD"
                frmAddKey.ShowDialog()
            Case "MNULICENSEADDFROMCLIPBOARD"
                AddLicenseFromClipboard()
            Case "MNULICENSEREMOVE"
                Call RemoveSelectedLicenses()
            Case "MNULICENSERESET"
                Call LicenseReset()
            Case ""
            Case "MNULICENSEALLOWCHECKOUT"
                ' The flag is toggled and sent to the service, then read back, so the tick shows
                ' the service's actual state. A timed-out read yields False because "" does not
                ' match the expected reply.
                If AllowLicenseCheckOut Then AllowLicenseCheckOut = False Else AllowLicenseCheckOut = True
                Call SetAllowCheckoutFlag(AllowLicenseCheckOut)
                AllowLicenseCheckOut = GetAllowCheckoutFlag()
                mnuLicenseAllowCheckout.Checked = AllowLicenseCheckOut
            Case "MNUNETWORKSETLISTENERIPADDRESS"
                CMD_SetListenerIPAddress()
            Case "MNUNETWORKSETLISTENERPORTNUMBER"
                CMD_SetListenerPortNumber()
            Case "MNUVIEWEVNOLIO"
                ' Each view toggle flips its flag and saves it at once, not only on close. The
                ' table is then reloaded, because product filtering happens only when
                ' CMD_Get_License_File rebuilds the list view.
                If viewKey04 Then viewKey04 = False Else viewKey04 = True
                SaveSetting(RegT, "General", "View Keys 04", CLng(viewKey04))
                mnuViewEvnoLio.Checked = viewKey04
                Call CMD_Get_License_File()
            Case "MNUVIEWSTICKFONT"
                If viewKey05 Then viewKey05 = False Else viewKey05 = True
                SaveSetting(RegT, "General", "View Keys 05", CLng(viewKey05))
                mnuViewStickFont.Checked = viewKey05
                Call CMD_Get_License_File()
            Case "MNUVIEWSTICKFONTEDITOR"
                If viewKey06 Then viewKey06 = False Else viewKey06 = True
                SaveSetting(RegT, "General", "View Keys 06", CLng(viewKey06))
                mnuViewStickFontEditor.Checked = viewKey06
                Call CMD_Get_License_File()
            Case "MNUVIEWSKETCHNC"
                If viewKey07 Then viewKey07 = False Else viewKey07 = True
                SaveSetting(RegT, "General", "View Keys 07", CLng(viewKey07))
                mnuViewSketchNC.Checked = viewKey07
                Call CMD_Get_License_File()
            Case "MNUVIEWREFRESH"
                Call CMD_Get_License_File()
            Case "MNUHELPFILE"
                ' The help file is expected in the Manuals folder under AppPath. If it is missing,
                ' a warning box is shown instead of handing the path to ShellFile.
                Dim strItem As String = IO.Path.Combine(AppPath, "Manuals", "SolteZo Help.chm")
                If Not File.Exists(strItem) Then MyMsgBox("Could not find the help file!" & vbCrLf & vbCrLf &
                    "Please check that this application is installed correctly," & vbCrLf &
                    "and reinstall it if neccessary.", MsgBoxStyle.Exclamation, MyAppName, FormStartPosition.CenterScreen, 60000) Else Call ShellFile(strItem)
            Case "MNUHELPABOUT"
                frmSplash.ShowDialog()

        End Select
    End Sub

    Private Sub MenuItem_MouseEnter(sender As Object, e As EventArgs) Handles mnuFileImport.MouseEnter,
       mnuFileExport.MouseEnter, mnuFileExit.MouseEnter, mnuLicenseAdd.MouseEnter,
       mnuLicenseAddFromClipboard.MouseEnter, mnuLicenseRemove.MouseEnter, mnuLicenseReset.MouseEnter,
       mnuLicenseAllowCheckout.MouseEnter, mnuHelpFile.MouseEnter, mnuHelpAbout.MouseEnter,
       mnuNetworkSetListenerIPAddress.MouseEnter, mnuNetworkSetListenerPortNumber.MouseEnter,
       mnuViewRefresh.MouseEnter, mnuViewEvnoLio.MouseEnter, mnuViewStickFont.MouseEnter,
       mnuViewStickFontEditor.MouseEnter, mnuViewSketchNC.MouseEnter, mnuLicenseLock.MouseEnter
        ' Hint text is chosen by the same upper-case Name strings as Menu_Click, so a renamed item
        ' loses its hint as well.
        Select Case sender.name.toupper
            Case "MNUFILEIMPORT"
                stMsg.Text = "Import licenses from a plain text file"
            Case "MNUFILEEXPORT"
                stMsg.Text = "Export the selected licenses to a plain text file"
            Case "MNUFILEEXIT"
                stMsg.Text = "Close this application"
            Case "MNULICENSEADD"
                stMsg.Text = "Add a new license to the license manager"
            Case "MNULICENSEADDFROMCLIPBOARD"
                stMsg.Text = "Add new licenses from the clipboard"
            Case "MNULICENSEREMOVE"
                stMsg.Text = "Remove the selected licenses"
            Case "MNULICENSELOCK"
                stMsg.Text = "Lock the selected licenses"
            Case "MNULICENSERESET"
                stMsg.Text = "Force the selected licenses back to the ""available"" state"
            Case "MNULICENSEALLOWCHECKOUT"
                stMsg.Text = "Allow or disallow client computers from checking out licenses from the license manager"
            Case "MNUNETWORKSETLISTENERIPADDRESS"
                stMsg.Text = "Select the IP address of the license manager TCP listener"
            Case "MNUNETWORKSETLISTENERPORTNUMBER"
                stMsg.Text = "Select the port number of the license manager TCP listener"
            Case "MNUVIEWEVNOLIO"
                stMsg.Text = "Enable displaying EvnoLio licenses"
            Case "MNUVIEWSTICKFONT"
                stMsg.Text = "Enable displaying StickFont licenses"
            Case "MNUVIEWSTICKFONTEDITOR"
                stMsg.Text = "Enable displaying StickFont Editor licenses"
            Case "MNUVIEWSKETCHNC"
                stMsg.Text = "Enable displaying SketchNC licenses"
            Case "MNUVIEWREFRESH"
                stMsg.Text = "Refresh the license display"
            Case "MNUHELPFILE"
                stMsg.Text = "Open the help file"
            Case "MNUHELPABOUT"
                stMsg.Text = "Display information about this application"
        End Select
        sBar.Refresh()
    End Sub


    Private Sub MenuItem_MouseLeave(sender As Object, e As EventArgs) Handles mnuFileImport.MouseLeave,
       mnuFileExport.MouseLeave, mnuFileExit.MouseLeave, mnuLicenseAdd.MouseLeave,
       mnuLicenseAddFromClipboard.MouseLeave, mnuLicenseRemove.MouseLeave, mnuLicenseReset.MouseLeave,
       mnuLicenseAllowCheckout.MouseLeave, mnuHelpFile.MouseLeave, mnuHelpAbout.MouseLeave,
       mnuNetworkSetListenerIPAddress.MouseLeave, mnuNetworkSetListenerPortNumber.MouseLeave,
       mnuViewRefresh.MouseLeave, mnuViewEvnoLio.MouseLeave, mnuViewStickFont.MouseLeave,
       mnuViewStickFontEditor.MouseLeave, mnuViewSketchNC.MouseLeave, mnuLicenseLock.MouseLeave
        stMsg.Text = ""
        sBar.Refresh()
    End Sub

    ''' <summary>
    ''' Clicking a header makes it the sort column and flips that column's own stored direction. For
    ''' example, the first click on column 0 turns True into False, while the first click on column
    ''' 1 turns False into True. Sorting happens on pKeys inside CMD_Get_License_File, which is why
    ''' a full reload follows.
    ''' </summary>
    Private Sub ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles lvKeys.ColumnClick

        SortColumnIndex = e.Column
        If SortColumnOrder(e.Column) Then SortColumnOrder(e.Column) = False Else SortColumnOrder(e.Column) = True
        Call CMD_Get_License_File()

    End Sub

    ''' <summary>
    ''' Writes list view rows as one line each of seven quoted, comma-separated fields: name, Tag
    ''' (the key code), serial, product, status, client, and the stored status date. All rows are
    ''' written when none is selected, otherwise only the selected ones. Keys hidden by the product
    ''' filter are never written, because the loop walks the list view, not pKeys.
    ''' </summary>
    Private Sub ExportLicenseFile()
        Dim saveDialog As New SaveFileDialog
        Dim fn As String, strMsg As String
        Dim intFile As Integer
        Dim exportAll As Boolean = False
        Dim recCount As Integer = 0
        '
        On Error GoTo errHandler
        '
        AddToLog("Exporting license file...")

        If lvKeys.Items.Count = 0 Then
            AddToLog("Nothing to export!")
            MyMsgBox("Nothing to export!", vbExclamation, MyAppName,
                           Windows.Forms.FormStartPosition.CenterScreen, 60000)
            Exit Sub
        End If

        If lvKeys.SelectedItems.Count = 0 Then exportAll = True

        fn = "Text File (*.txt)|*.txt|"
        fn = fn & "All Files (*.*)|*.*"
        saveDialog.Filter = fn
        saveDialog.CheckPathExists = True
        saveDialog.FileName = ""
        saveDialog.Title = "Save As"
        saveDialog.ShowDialog()
        fn = saveDialog.FileName
        ' Cancelling the dialog leaves FileName empty, so nothing is opened or written.
        If fn = "" Then Exit Sub
        intFile = FreeFile()
        FileOpen(intFile, fn, OpenMode.Output, OpenAccess.Write)
        Dim i, intKeyIndex As Integer
        Dim keySerial As String
        For i = 0 To lvKeys.Items.Count - 1
            If exportAll Or lvKeys.Items(i).Selected Then
                ' Print adds no line break, so each field, each comma and the closing vbCrLf are
                ' printed separately to build one line per license.
                Print(intFile, """" & lvKeys.Items(i).Text & """")
                Print(intFile, ",")
                Print(intFile, """" & CStr(lvKeys.Items(i).Tag) & """")
                Print(intFile, ",")
                keySerial = lvKeys.Items(i).SubItems(1).Text
                Print(intFile, """" & keySerial & """")
                Print(intFile, ",")
                Print(intFile, """" & lvKeys.Items(i).SubItems(2).Text & """")
                Print(intFile, ",")
                Print(intFile, """" & lvKeys.Items(i).SubItems(3).Text & """")
                Print(intFile, ",")
                Print(intFile, """" & lvKeys.Items(i).SubItems(4).Text & """")
                Print(intFile, ",")
                ' Column 5 of the list view shows elapsed time, not the date, so the status date
                ' is taken from pKeys through the entry found by serial.
                intKeyIndex = GetKeyIndex(keySerial)
                Print(intFile, """" & pKeys(intKeyIndex).StatusDate & """")
                Print(intFile, vbCrLf)
                recCount += 1
            End If
        Next
        FileClose(intFile)

        If recCount = 1 Then
            AddToLog("Exported 1 license to:  " & fn)
            MyMsgBox("Exported 1 license", vbInformation, MyAppName,
                           Windows.Forms.FormStartPosition.CenterScreen, 60000)
        ElseIf recCount > 1 Then
            AddToLog("Exported " & recCount & " licenses to:  " & fn)
            MyMsgBox("Exported " & recCount & " licenses", vbInformation, MyAppName,
                           Windows.Forms.FormStartPosition.CenterScreen, 60000)
        End If

        stMsg.Text = ""
        Exit Sub
' The error is only logged; no box is shown. The output file is closed so its file number is
' released.
errHandler:
        strMsg = "Error in frmMain::ExportLicenseFile!  " & Err.Number & ", " & Err.Description
        AddToLog(strMsg)
        FileClose(intFile)
    End Sub

    ''' <summary>
    ''' Each non-blank line is handled in one of two forms. If the CSV fields at index 1 and 2 are
    ''' both non-empty, the line is rebuilt into a license string, encrypted against this machine's
    ''' volume serial and sent to the service. Otherwise the line is read as plain text and passed
    ''' to AddLicense. Status 0, 1 and 2 are counted as added, duplicate and invalid.
    ''' </summary>
    Private Sub ImportLicenseFile()
        Dim loadDialog As New OpenFileDialog
        Dim fn As String, aLine As String, strMsg As String
        Dim eol As Integer, result As String, stmp As String
        Dim itemArray() As String
        Dim importSerial As String, importKey As String
        Dim ilcnt As Integer = 0, npcnt As Integer = 0, ivcnt As Integer = 0
        '
        On Error GoTo errHandler
        '
        fn = "Text Files (*.txt)|*.txt|"
        fn = fn & "All Files (*.*)|*.*"
        loadDialog.Filter = fn
        loadDialog.FileName = ""
        loadDialog.Title = "Select File to Import"
        AddToLog("Importing license file...")
        If loadDialog.ShowDialog() = DialogResult.Cancel Then Exit Sub
        fn = loadDialog.FileName
        AddToLog("Importing from:  " & fn)
        ' The poll is held off so the update file produced by each add does not trigger a reload
        ' in the middle of the import. It is cleared at the end and in the error handler.
        UpdateInhibit = True
        For Each aLine In File.ReadAllLines(fn)
            aLine = Trim(aLine)
            If aLine = "" Then Continue For

            '
            ' item array(1) = copy protection key (hex), item array (2) = volume serial number (hex),
            ' item array(3) = key name, item array(4) = serial number,
            ' item array(5) = corporation, item array(6) = street, item array(7) = state, item array(8) = zip,
            ' item array(9) = content, item array(10) = group, item array(11) = key serial, item array(12) = sysinfo integer
            '
            itemArray = CSVItemsToArray(aLine)
            importKey = ""
            importSerial = ""
            ' Length > 2 ensures index 2 exists. A line with fewer fields keeps both values empty
            ' and takes the plain-text path below.
            If itemArray.Length > 2 Then
                importKey = itemArray(1)
                importSerial = itemArray(2)
            End If
            If importKey <> "" And importSerial <> "" Then
                stmp = ""
                result = GetVolumeSN()
                ' Reformats the serial into three dash-separated groups: left 4, characters 5 to
                ' 8, right 4. For example, "ABCD1234EF56" becomes "ABCD-1234-EF56".
                importSerial = Strings.Left(importSerial, 4) & "-" & Mid(importSerial, 5, 4) & "-" & Strings.Right(importSerial, 4)
                ' The text is built only when index 7 exists (eight or more fields). It is serial
                ' and key, then fields 5, 6 and 7, each joined by "::". Otherwise stmp stays "".
                If itemArray.Length > 7 Then
                    stmp = importSerial & importKey & "::"
                    stmp = stmp & itemArray(5) & "::"
                    stmp = stmp & itemArray(6) & "::"
                    stmp = stmp & itemArray(7)
                End If
                ' The local volume serial from GetVolumeSN is the encryption seed, and the same
                ' value is sent alongside the data in CMD_Add_License.
                aLine = EncryptLicense(stmp, "", result)
                Select Case CMD_Add_License(aLine, result)

                    Case 0 : ilcnt += 1 : stMsg.Text = "Added license  " & itemArray(3)
                    Case 1 : npcnt += 1 : stMsg.Text = "Rejected duplicate license  " & itemArray(3)
                    Case 2 : ivcnt += 1 : stMsg.Text = "Rejected invalid license"

                End Select
            Else
                ' In the plain form, everything from the first ";" on is dropped. For example,
                ' "ABCD1234EF56 XYZ ; note" keeps "ABCD1234EF56 XYZ ". The first 12 characters
                ' become AddLicense's key argument and the trimmed rest becomes its name argument.
                eol = InStr(1, aLine, ";", vbTextCompare)
                If eol > 0 Then
                    aLine = aLine.Substring(0, eol - 1)
                End If
                importSerial = Strings.Left(aLine, 12)
                importKey = Trim(Mid(aLine, 13))
                Select Case AddLicense(importKey, importSerial)

                    Case 0 : ilcnt += 1 : stMsg.Text = "Added license  " & GenerateSerial()
                    Case 1 : npcnt += 1 : stMsg.Text = "Rejected duplicate license  " & GenerateSerial()
                    Case 2 : ivcnt += 1 : stMsg.Text = "Rejected invalid license"

                End Select
                sBar.Refresh()
            End If
        Next
        ' The table is reloaded once after all adds. The reply and update files the batch left
        ' behind are then discarded before the poll is allowed to run again.
        Call CMD_Get_License_File()
        MyFileDelete(UIReplyFile)
        MyFileDelete(UIUpdateFile)
        UpdateInhibit = False

        strMsg = ilcnt & " Licenses Added" & vbCrLf
        strMsg = strMsg & npcnt & " Duplicate Licenses Rejected" & vbCrLf
        strMsg = strMsg & ivcnt & " Invalid Licenses Rejected"

        AddToLog("Import results:")
        AddToLog(strMsg)
        MyMsgBox(strMsg, vbInformation, MyAppName,
                           Windows.Forms.FormStartPosition.CenterScreen, 60000)

        stMsg.Text = ""
        Exit Sub
' On error the poll is re-enabled, but no reload or summary follows. Licenses already accepted by
' the service stay added.
errHandler:
        strMsg = "Error in frmMain::ImportLicenseFile!  " & Err.Number & ", " & Err.Description
        AddToLog(strMsg)
        UpdateInhibit = False

    End Sub

    Private Sub AddLicenseFromClipboard()
        Dim cbContents As String
        Dim licenseName As String = ""
        Dim licenseKey As String = ""
        Dim strMsg As String
        Dim lineCount As Integer
        Dim characterPosition As Integer
        Dim licensesAdded As Integer = 0
        Dim duplicateLicensesRejected As Integer = 0
        Dim invalidLicensesRejected As Integer = 0
        '
        On Error GoTo errHandler
        '
        cbContents = Clipboard.GetText
        ' Split runs before the empty check. Empty text gives a one-element array, which the
        ' UBound test would also reject.
        Dim lines = Split(cbContents, vbCrLf)
        If cbContents = "" Then Exit Sub
        If UBound(lines) < 2 Then Exit Sub
        AddToLog("Adding licenses from clipboard...")
        UpdateInhibit = True
        For lineCount = 1 To UBound(lines)
            If InStr(1, lines(lineCount), "=", vbTextCompare) > 0 Then
                licenseName = ""
                licenseKey = ""
            End If
            If Trim(lines(lineCount)) = "" Then
                licenseName = ""
                licenseKey = ""
            End If
            ' The match ignores case, and the trimmed text after the colon becomes the name. The
            ' length test requires at least one character after "NAME:". For example, "Name: Shop
            ' 7" has position 1, Mid from 6 gives " Shop 7", and trimming gives "Shop 7".
            characterPosition = InStr(1, UCase(lines(lineCount)), "NAME:", vbTextCompare)
            If characterPosition > 0 Then
                If Len(lines(lineCount)) > characterPosition + 4 Then
                    licenseName = Trim(Mid(lines(lineCount), characterPosition + 5))
                End If
            End If
            ' Same rule for "KEY:". A name and a key on the same line, or on separate lines, both
            ' form a pair.
            characterPosition = InStr(1, UCase(lines(lineCount)), "KEY:", vbTextCompare)
            If characterPosition > 0 Then
                If Len(lines(lineCount)) > characterPosition + 3 Then
                    licenseKey = Trim(Mid(lines(lineCount), characterPosition + 4))
                End If
            End If
            If licenseName <> "" And licenseKey <> "" Then
                Select Case AddLicense(licenseName, licenseKey)

                    Case 0 : licensesAdded += 1 : stMsg.Text = "Added license  " & GenerateSerial()
                    Case 1 : duplicateLicensesRejected += 1 : stMsg.Text = "Rejected duplicate license  " & GenerateSerial()
                    Case 2 : invalidLicensesRejected += 1 : stMsg.Text = "Rejected invalid license"

                End Select
                sBar.Refresh()
                licenseName = ""
                licenseKey = ""
            End If
        Next
        Call CMD_Get_License_File()
        MyFileDelete(UIReplyFile)
        MyFileDelete(UIUpdateFile)
        UpdateInhibit = False

        strMsg = licensesAdded & " Licenses Added" & vbCrLf
        strMsg = strMsg & duplicateLicensesRejected & " Duplicate Licenses Rejected" & vbCrLf
        strMsg = strMsg & invalidLicensesRejected & " Invalid Licenses Rejected"

        AddToLog("Import from clipboard results:")
        AddToLog(strMsg)

        MyMsgBox(strMsg, vbInformation, MyAppName,
                           Windows.Forms.FormStartPosition.CenterScreen, 60000)

        UpdateInhibit = False
        Exit Sub

errHandler:
        strMsg = "Error in frmMain::AddLicenseFromClipboard!  " & Err.Number & ", " & Err.Description
        AddToLog(strMsg)
        UpdateInhibit = False
    End Sub

    ''' <summary>
    ''' Only selected rows whose status column reads exactly "Available" are sent for removal, after
    ''' a yes/no confirmation. Other rows are skipped without notice. Only successful removals are
    ''' counted, and the result goes to the log with no message box.
    ''' </summary>
    Private Sub RemoveSelectedLicenses()
        Dim i As Integer, strStatus As String
        Dim strMsg As String
        Dim confirmMsg As String
        Dim selectedKeys As Integer = lvKeys.SelectedItems.Count
        Dim KeySerial As String
        Dim countRemovedKeys As Integer = 0
        '
        On Error GoTo errHandler
        '
        If selectedKeys = 0 Then Exit Sub
        AddToLog("Removing selected licenses...")

        confirmMsg = "Are you sure you want to remove the selected licenses?"
        If MyMsgBox(confirmMsg, vbYesNo + vbQuestion, MyAppName,
                    Windows.Forms.FormStartPosition.CenterScreen, 60000) <> vbYes Then Exit Sub
        UpdateInhibit = True
        ' The loop walks the list view by index. The poll is inhibited and the reload comes only
        ' after the loop, so the rows and their indexes stay stable throughout.
        For i = 0 To lvKeys.Items.Count - 1
            If lvKeys.Items(i).Selected Then
                strStatus = lvKeys.Items(i).SubItems(3).Text
                If strStatus = "Available" Then
                    stMsg.Text = "Removing license " & lvKeys.Items(i).SubItems(1).Text
                    UpdateInhibit = True
                    KeySerial = lvKeys.Items(i).SubItems(1).Text
                    If CMD_License_Remove(KeySerial) Then
                        AddToLog("Successfully removed license " & KeySerial)
                        stMsg.Text = "Successfully removed license " & KeySerial
                        sBar.Refresh()
                        countRemovedKeys += 1
                    End If
                End If
            End If
        Next
        Call CMD_Get_License_File()
        MyFileDelete(UIReplyFile)
        MyFileDelete(UIUpdateFile)
        UpdateInhibit = False

        If countRemovedKeys = 0 Then
            AddToLog("No licenses were removed")
        ElseIf countRemovedKeys = 1 Then
            AddToLog("Removed 1 license")
        ElseIf countRemovedKeys > 1 Then
            AddToLog("Removed " & countRemovedKeys & " licenses")
        End If

        stMsg.Text = ""
        Exit Sub
errHandler:
        strMsg = "Error in frmMain::RemoveSelectedLicenses!  " & Err.Number & ", " & Err.Description
        AddToLog(strMsg)
    End Sub

    ''' <summary>
    ''' Concatenates UserKey and UserName, then XORs each character's code with the matching
    ''' character of the key from GetEncryptKey(SeedVal, length). Each result is written as two
    ''' lowercase hex digits, separated by single spaces, so n characters give 3n-1 output
    ''' characters. For example, code 65 XOR 66 = 3, written as "03". DecryptLicense reverses this
    ''' format.
    ''' </summary>
    Private Function EncryptLicense(ByVal UserKey As String, ByVal UserName As String,
                                    ByVal SeedVal As String) As String
        Dim result As String = ""
        Dim lc As Integer = 1
        Dim cryptKey As String
        Dim msg As String = UserKey & UserName
        Dim hexChar As String
        Dim cnt As Integer
        '
        On Error GoTo errHandler
        '
        cryptKey = GetEncryptKey(SeedVal, Len(msg))
        For cnt = 1 To Len(msg)
            hexChar = Hex(Asc(Mid(msg, cnt, 1)) Xor Asc(Mid(cryptKey, lc, 1)))
            ' Hex drops leading zeros. Padding keeps every byte two digits wide, so the decoder
            ' can step through the text in threes.
            If Len(hexChar) = 1 Then hexChar = "0" & hexChar
            result = result & LCase(hexChar)
            If cnt < Len(msg) Then result = result & " "
            lc += 1
            ' The key position cycles 1..512, so the 513th message character reuses key character
            ' 1.
            If lc > 512 Then lc = 1
        Next
        Return result
errHandler:
        Dim msg2 As String = "Error in frmMain::EncryptLicense!  " & Err.Number & ", " & Err.Description
        AddToLog(msg2)

    End Function

    ''' <summary>
    ''' Reads the spaced hex produced by EncryptLicense. The byte count is (length+1)/3, and byte k
    ''' starts at position 3k-2. For example, "03 1f" has length 5, giving 2 bytes read at positions
    ''' 1 and 4. Each byte is XORed with the key character at the same cycling 1..512 position. Any
    ''' error returns "".
    ''' </summary>
    Private Function DecryptLicense(ByVal strKeyfile As String, ByVal strSeed As String) As String
        Dim result As String = ""
        Dim cryptKey As String
        Dim charVal As Integer
        Dim workVal As Integer
        Dim charCount As Integer
        Dim keyIndex As Integer = 1
        Dim cnt As Integer = 1
        '
        On Error GoTo errHandler
        '
        cryptKey = GetEncryptKey(strSeed, Len(strKeyfile))
        charCount = CInt((Len(strKeyfile) + 1) / 3)
        Do Until cnt > charCount
            charVal = Base16To10(UCase(Mid(strKeyfile, (cnt * 3) - 2, 2)))
            workVal = charVal Xor Asc(Mid(cryptKey, keyIndex, 1))
            ' Values outside 0..255 are left out rather than passed to Chr.
            If workVal >= 0 And workVal <= 255 Then result = result & Chr(workVal)
            cnt += 1
            keyIndex += 1
            If keyIndex > 512 Then keyIndex = 1
        Loop
        Return result
errHandler:
        Dim msg2 As String = "Error in frmMain::DecryptLicense!  " & Err.Number & ", " & Err.Description
        AddToLog(msg2)
        Return ""
    End Function

    ''' <summary>
    ''' First counts the selected rows that are neither "In Use" nor "Locked". If there are none, it
    ''' warns and stops; otherwise it asks for confirmation. The second loop then sends a lock
    ''' command for every selected row, and only the service's "LOCK_SUCCESS" replies are counted.
    ''' </summary>
    Private Sub LicenseLock()
        Dim i As Integer, strStatus As String, strMsg As String
        Dim confirmMsg As String
        Dim keySerial As String
        Dim licensesLocked As Integer = 0
        Dim selLock As Integer
        '
        On Error GoTo errHandler
        '
        If lvKeys.Items.Count = 0 Then Exit Sub
        If lvKeys.SelectedItems.Count = 0 Then Exit Sub
        '
        selLock = 0
        For i = 0 To lvKeys.Items.Count - 1
            If lvKeys.Items(i).Selected Then
                strStatus = lvKeys.Items(i).SubItems(3).Text
                If strStatus <> "In Use" And strStatus <> "Locked" Then
                    selLock += 1
                End If
            End If
        Next
        If selLock > 0 Then
            confirmMsg = "Are you sure you want to lock the selected licenses?"
            If MyMsgBox(confirmMsg, vbYesNo + vbQuestion, MyAppName,
                        Windows.Forms.FormStartPosition.CenterScreen, 60000) <> vbYes Then Exit Sub
        Else
            MyMsgBox("No selected licenses can be locked!", vbExclamation, MyAppName,
                           Windows.Forms.FormStartPosition.CenterScreen, 60000)
            Exit Sub
        End If
        AddToLog("Locking selected licenses...")
        UpdateInhibit = True
        For i = 0 To lvKeys.Items.Count - 1
            If lvKeys.Items(i).Selected Then
                keySerial = lvKeys.Items(i).SubItems(1).Text
                If CMD_License_Lock(keySerial) Then
                    stMsg.Text = "Successfully locked license " & keySerial
                    sBar.Refresh()
                    licensesLocked += 1
                End If
            End If
        Next
        Call CMD_Get_License_File()
        MyFileDelete(UIReplyFile)
        MyFileDelete(UIUpdateFile)
        UpdateInhibit = False
        If licensesLocked = 0 Then
            AddToLog("No licenses were locked!")
            MyMsgBox("No licenses were locked!", vbInformation, MyAppName,
                           Windows.Forms.FormStartPosition.CenterScreen, 60000)
        ElseIf licensesLocked = 1 Then
            AddToLog("Successfully locked 1 license")
            MyMsgBox("Successfully locked 1 license", vbInformation, MyAppName,
                           Windows.Forms.FormStartPosition.CenterScreen, 60000)
        ElseIf licensesLocked > 1 Then
            AddToLog("Successfully locked " & licensesLocked & " licenses")
            MyMsgBox("Successfully locked " & licensesLocked & " licenses", vbInformation, MyAppName,
                           Windows.Forms.FormStartPosition.CenterScreen, 60000)
        End If

        stMsg.Text = ""
        Exit Sub
errHandler:
        strMsg = "Error in frmMain::LicenseLock!  " & Err.Number & ", " & Err.Description
        AddToLog(strMsg)
    End Sub

    ''' <summary>
    ''' Same two-pass pattern as LicenseLock. Confirmation is asked only when at least one selected
    ''' row is not "Available", then every selected row is sent and only "RESET_SUCCESS" replies are
    ''' counted.
    ''' </summary>
    Private Sub LicenseReset()
        Dim i As Integer, strStatus As String, strMsg As String
        Dim confirmMsg As String
        Dim keySerial As String
        Dim licensesReset As Integer = 0
        Dim selLock As Integer
        '
        On Error GoTo errHandler
        '
        If lvKeys.Items.Count = 0 Then Exit Sub
        If lvKeys.SelectedItems.Count = 0 Then Exit Sub
        '
        selLock = 0
        For i = 0 To lvKeys.Items.Count - 1
            If lvKeys.Items(i).Selected Then
                strStatus = lvKeys.Items(i).SubItems(3).Text
                If strStatus <> "Available" Then
                    selLock += 1
                End If
            End If
        Next
        If selLock > 0 Then
            confirmMsg = "Are you sure you want to reset the selected licenses?"
            If MyMsgBox(confirmMsg, vbYesNo + vbQuestion, MyAppName,
                        Windows.Forms.FormStartPosition.CenterScreen, 60000) <> vbYes Then Exit Sub
        Else
            MyMsgBox("No selected licenses are in use!", vbExclamation, MyAppName,
                           Windows.Forms.FormStartPosition.CenterScreen, 60000)
            Exit Sub
        End If
        AddToLog("Resetting selected licenses...")
        UpdateInhibit = True
        For i = 0 To lvKeys.Items.Count - 1
            If lvKeys.Items(i).Selected Then
                keySerial = lvKeys.Items(i).SubItems(1).Text
                If CMD_License_Reset(keySerial) Then
                    stMsg.Text = "Successfully reset license " & keySerial
                    sBar.Refresh()
                    licensesReset += 1
                End If
            End If
        Next
        Call CMD_Get_License_File()
        MyFileDelete(UIReplyFile)
        MyFileDelete(UIUpdateFile)
        UpdateInhibit = False
        If licensesReset = 0 Then
            AddToLog("No licenses were reset!")
            MyMsgBox("No licenses were reset!", vbInformation, MyAppName,
                           Windows.Forms.FormStartPosition.CenterScreen, 60000)
        ElseIf licensesReset = 1 Then
            AddToLog("Successfully reset 1 license")
            MyMsgBox("Successfully reset 1 license", vbInformation, MyAppName,
                           Windows.Forms.FormStartPosition.CenterScreen, 60000)
        ElseIf licensesReset > 1 Then
            AddToLog("Successfully reset " & licensesReset & " licenses")
            MyMsgBox("Successfully reset " & licensesReset & " licenses", vbInformation, MyAppName,
                           Windows.Forms.FormStartPosition.CenterScreen, 60000)
        End If

        stMsg.Text = ""
        Exit Sub
errHandler:
        strMsg = "Error in frmMain::LicenseReset!  " & Err.Number & ", " & Err.Description
        AddToLog(strMsg)
    End Sub

    ''' <summary>
    ''' UBound(pKeys) is the license total because index 0 is unused. Hidden is that total minus the
    ''' rows shown. For example, 10 keys with 7 rows visible give "10 Licenses, ... 3 Hidden". The
    ''' second panel shows address and port separated by " : ".
    ''' </summary>
    Private Sub UpdateStatusBar()
        Dim strMsg As String
        On Error GoTo errHandler
        strMsg = UBound(pKeys) & " Licenses,  " & StatusCount(StatusEnum.IN_USE) & " In Use,  "
        strMsg = strMsg & StatusCount(StatusEnum.CHECKED_OUT) & " Checked Out,  "
        strMsg = strMsg & StatusCount(StatusEnum.LOCKED) & " Locked,  "
        strMsg = strMsg & StatusCount(StatusEnum.AVAILABLE) & " Available,  "
        strMsg = strMsg & UBound(pKeys) - lvKeys.Items.Count & " Hidden"
        stStatus.Text = strMsg & Space(5)
        sBar.Refresh()
        strMsg = ListenerIPAddress & " : " & ListenerPortNumber
        stListener.Text = strMsg
        Exit Sub
errHandler:
        strMsg = "Error in frmMain::UpdateStatusBar!  " & Err.Number & ", " & Err.Description
        AddToLog(strMsg)
    End Sub

    ''' <summary>
    ''' Counts entries 1..UBound(pKeys) with the given status. An empty table (UBound 0) returns 0.
    ''' </summary>
    Private Function StatusCount(ByVal Status As StatusEnum) As Integer
        Dim strMsg As String
        On Error GoTo errHandler
        Dim cnt As Integer = 0
        For i As Integer = 1 To UBound(pKeys)
            If pKeys(i).Status = Status Then cnt += 1
        Next
        Return cnt
errHandler:
        strMsg = "Error in frmMain::StatusCount!  " & Err.Number & ", " & Err.Description
        AddToLog(strMsg)
    End Function


    ''' <summary>
    ''' Applies one license's status message. Anything from "&lt;eob&gt;" on is dropped and the
    ''' first 15 characters are skipped. The rest is "seed data", and the data decrypts to
    ''' tab-separated serial, status, computer and status date. The matching row and pKeys entry
    ''' (serial compared case-insensitively) are updated, then the status bar, and the next refresh
    ''' is brought forward.
    ''' </summary>
    Private Sub LicenseStatusUpdate(ByVal strMsg As String)
        On Error GoTo errHandler
        Dim i As Integer
        Dim eol As Integer
        Dim strSeed As String, strKeyData As String, strEncrypted As String, strPlain As String
        Dim strKey As String, strStatus As String, strComputer As String, strStatusDate As String
        Dim KeyAgeInSeconds As Long
        eol = InStr(strMsg, "<eob>")
        If eol > 0 Then strMsg = Strings.Left(strMsg, eol - 1)
        If Len(strMsg) > 15 Then
            strEncrypted = Mid(strMsg, 16)
        Else
            Exit Sub
        End If
        ' eol is the 1-based position of the first space. Substring(0, eol) ends on that space and
        ' Mid(…, eol) starts on it, and both are trimmed. For example, "S1 03 1f" gives seed "S1"
        ' and data "03 1f".
        eol = InStr(1, strEncrypted, " ", vbTextCompare)
        If eol > 0 Then
            strSeed = Trim(strEncrypted.Substring(0, eol))
            strKeyData = Trim(Mid(strEncrypted, eol))
        Else
            Exit Sub
        End If
        strPlain = DecryptLicense(strKeyData, strSeed)
        ' Fewer than four tab-separated fields raises an index error. The handler catches it,
        ' leaving both the view and pKeys untouched.
        Dim MyValues As String() = Split(strPlain, vbTab)
        strKey = MyValues(0)
        strStatus = StatusToString(MyValues(1))
        strComputer = MyValues(2)
        strStatusDate = MyValues(3)
        ' An unparsable date makes CDate raise here, which jumps to the handler before either
        ' update loop runs.
        KeyAgeInSeconds = DateDiff(DateInterval.Second, CDate(strStatusDate), Now())
        '
        ' update the list view
        For i = 0 To lvKeys.Items.Count - 1
            If UCase(lvKeys.Items(i).SubItems(1).Text) = UCase(strKey) Then
                lvKeys.Items(i).SubItems(1).Text = strKey
                lvKeys.Items(i).SubItems(3).Text = strStatus
                lvKeys.Items(i).SubItems(4).Text = strComputer
                ' The elapsed-time column is filled only for "In Use" and "Checked Out"; any other
                ' status clears it.
                If strStatus = "In Use" Or strStatus = "Checked Out" Then
                    lvKeys.Items(i).SubItems(5).Text = SecondsToTime(CInt(KeyAgeInSeconds))
                Else
                    lvKeys.Items(i).SubItems(5).Text = ""
                End If
                Exit For
            End If
        Next
        '
        ' update the license status array
        For i = 1 To UBound(pKeys)
            If pKeys(i).KeySerial.ToUpper = strKey.ToUpper Then
                With pKeys(i)
                    .KeySerial = strKey
                    ' Enum.Parse accepts the raw field as either a member name or its number
                    ' written as text.
                    .Status = [Enum].Parse(GetType(StatusEnum), MyValues(1))
                    If IsValidDate(strStatusDate) Then
                        .StatusDate = strStatusDate
                    Else
                        .StatusDate = Now()
                    End If
                    ' The computer field is split by GetSplitItem; item 0 becomes ClientName and
                    ' item 1 becomes ClientIP.
                    .ClientName = GetSplitItem(strComputer, 0)
                    .ClientIP = GetSplitItem(strComputer, 1)
                End With
                Exit For
            End If
        Next
        Call UpdateStatusBar()
        '
        ' speed up time updates
        Call TimerEnable(TimerRefresh, 2000)
        Exit Sub
        '
errHandler:
        Dim msg As String = "Error in frmMain::LicenseStatusUpdate!  " & Err.Number & ", " & Err.Description
        AddToLog(msg)
    End Sub

    ''' <summary>
    ''' Returns 0 (added), 1 (duplicate) or 2 (invalid). A blank name or key, or a key that fails
    ''' DeconstructKey, returns 2 without contacting the service. Otherwise the stripped key is
    ''' reformatted into dash groups, encrypted together with the name using the volume serial as
    ''' seed, and sent through CMD_Add_License.
    ''' </summary>
    Public Function AddLicense(ByVal strUserName As String, ByVal strUserKey As String) As Integer
        Dim ID As String, encrypted As String, result As String
        Dim licensePart As String
        On Error GoTo errHandler
        If Trim(strUserName) = "" Then Return 2
        If Trim(strUserKey) = "" Then Return 2
        '
        AddToLog("Adding a license...")
        ID = GetUserID(strUserName)
        licensePart = StripKey(strUserKey)
        result = GetVolumeSN()
        If Not DeconstructKey(licensePart) Then Return 2
        ' Substring(0, 4) raises on a key shorter than 4 characters, which the handler turns into
        ' 2.
        licensePart = licensePart.Substring(0, 4) & "-" & Mid(licensePart, 5, 4) & "-" & Strings.Right(licensePart, 4)
        encrypted = EncryptLicense(licensePart, strUserName, result)
        '
        ' a status of 0 is good, 1 indicates a duplicate key, 2 indicates an invalid key (key checksum failure)
        Dim status = CMD_Add_License(encrypted, result)
        Select Case status
            Case 0 : AddToLog("Key was successfully added to the database")
            Case 1 : AddToLog("Key is already in the database")
            Case 2 : AddToLog("Key is invalid")
        End Select
        Return status
        '
errHandler:
        Dim msg As String = "Error in frmMain::AddLicense!  " & Err.Number & ", " & Err.Description
        AddToLog(msg)
        Return 2
    End Function

    Private Sub TimerRefresh_Tick(sender As Object, e As EventArgs) Handles TimerRefresh.Tick
        Call CMD_Get_License_File()
    End Sub

    ''' <summary>
    ''' Requests the full table. The first 8 characters of the reply are the seed and the rest is
    ''' encrypted hex. After decryption, GetKeyTable builds pKeys and reports the expected count. Up
    ''' to five attempts are made until UBound(pKeys) matches that count. The table is then sorted,
    ''' rows are built for the enabled product codes, the previous selection is restored by serial,
    ''' and the next refresh interval is chosen.
    ''' </summary>
    Public Sub CMD_Get_License_File()
        Dim i As Integer, j As Integer
        Dim strEncrypted As String
        Dim keySeed As String, strPlain As String
        Dim keyCount As Integer
        Dim IDList() As String = {""}
        Dim viewedKeys As Integer
        Dim NewLicenseList(0) As ListViewItem
        Dim nLAttempts As Integer = 0

        On Error GoTo errHandler
        '
        stStatus.Text = "Connecting to the LORVIRA service...     "
        sBar.Refresh()
        While True
            strEncrypted = WaitForServiceResponse("NCP_GET_LICFILE", 5000)
            ' A reply under 9 characters (including "" on a timeout) goes straight to timer setup,
            ' leaving pKeys and the list view as they were.
            If Len(strEncrypted) < 9 Then GoTo resExit
            keySeed = strEncrypted.Substring(0, 8)
            strEncrypted = Mid(strEncrypted, 9)
            strPlain = DecryptLicense(strEncrypted, keySeed)
            pKeys = GetKeyTable(strPlain, keyCount)
            '
            ' expected key count should equal the ubound to pkeys
            If UBound(pKeys) = keyCount Then Exit While
            '
            ' don't try this too many times
            nLAttempts += 1
            ' nLAttempts reaches 5 after the fifth mismatch. The table from that last attempt is
            ' used as it is.
            If nLAttempts > 4 Then Exit While
        End While
        '
        ' sort the keys
        pKeys = SortKeyTable(pKeys, SortColumnIndex, SortColumnOrder(SortColumnIndex))
        '
        Dim KeyAgeInSeconds As Long

        ' Starting at -1 puts the first visible key at index 0. If no key passes the filter,
        ' NewLicenseList(0) stays Nothing, which the AddRange check below relies on.
        viewedKeys = -1
        For i = 1 To UBound(pKeys)
            With pKeys(i)
                If (.ProductCode = 4 And viewKey04) Or (.ProductCode = 5 And viewKey05) Or
                        (.ProductCode = 6 And viewKey06) Or (.ProductCode = 7 And viewKey07) Then

                    viewedKeys += 1
                    ReDim Preserve NewLicenseList(viewedKeys)
                    NewLicenseList(viewedKeys) = New ListViewItem

                    NewLicenseList(viewedKeys).Text = .KeyName
                    NewLicenseList(viewedKeys).Tag = .KeyCode
                    NewLicenseList(viewedKeys).SubItems.Add(.KeySerial)
                    NewLicenseList(viewedKeys).SubItems.Add(.Product)
                    NewLicenseList(viewedKeys).SubItems.Add(StatusToString(.Status))
                    ' Column 4 shows "name : ip" when either part is present, and is empty
                    ' otherwise.
                    If .ClientName <> "" Or .ClientIP <> "" Then
                        NewLicenseList(viewedKeys).SubItems.Add(.ClientName & " : " & .ClientIP)
                    Else
                        NewLicenseList(viewedKeys).SubItems.Add("")
                    End If
                    ' An invalid StatusDate counts as 0 seconds elapsed.
                    If IsValidDate(.StatusDate) Then
                        KeyAgeInSeconds = DateDiff(DateInterval.Second, CDate(.StatusDate), Now())
                    Else
                        KeyAgeInSeconds = 0
                    End If
                    If .Status = StatusEnum.IN_USE Or .Status = StatusEnum.CHECKED_OUT Then
                        NewLicenseList(viewedKeys).SubItems.Add(SecondsToTime(CInt(KeyAgeInSeconds)))
                    Else
                        NewLicenseList(viewedKeys).SubItems.Add("")
                    End If
                End If
            End With
        Next
        ' Selected serials are saved before Clear. IDList(0) is an empty placeholder, and real
        ' entries start at index 1.
        For i = 0 To lvKeys.Items.Count - 1
            If lvKeys.Items(i).Selected Then
                ReDim Preserve IDList(UBound(IDList) + 1)
                IDList(UBound(IDList)) = lvKeys.Items(i).SubItems(1).Text
            End If
        Next
        ' BeginUpdate and EndUpdate wrap the clear, the refill and the reselection, so the list
        ' view redraws once.
        lvKeys.BeginUpdate()
        lvKeys.Items.Clear()
        If Not IsNothing(NewLicenseList(0)) Then lvKeys.Items.AddRange(NewLicenseList)
        For i = 1 To UBound(IDList)
            For j = 0 To lvKeys.Items.Count - 1
                ' Reselection compares serials exactly, including case. Every saved serial is
                ' checked against every row.
                If lvKeys.Items(j).SubItems(1).Text = IDList(i) Then lvKeys.Items(j).Selected = True
            Next
        Next
        lvKeys.EndUpdate()
resExit:
        TimerRefresh.Enabled = False
        ' UIResponseTimeout reflects only the last WaitForServiceResponse call, that is, the final
        ' table request. Outcomes: 60 s when rows are shown, 2 s while the list is empty, 20 s
        ' after a timeout.
        If Not UIResponseTimeout Then
            Call UpdateStatusBar()
            If lvKeys.Items.Count > 0 Then
                TimerRefresh.Interval = 60000
            Else
                TimerRefresh.Interval = 2000
            End If
        Else
            stStatus.Text = "Could not connect to LORVIRA service     "
            sBar.Refresh()
            TimerRefresh.Interval = 20000
        End If
        TimerRefresh.Enabled = True
        TimerEnable(tmrElapsedTimeUpdate, 5000)
        Exit Sub

' The timer is re-enabled with whatever interval it had, so automatic refreshes continue after a
' failure.
errHandler:
        Dim msg As String = "Error in frmMain::CMD_Get_License_File!  " & Err.Number & ", " & Err.Description
        AddToLog(msg)
        TimerRefresh.Enabled = True

    End Sub


    ''' <summary>
    ''' Every 5 s, refreshes the elapsed-time column of "In Use" and "Checked Out" rows without
    ''' contacting the service. It uses the StatusDate cached in pKeys. i counts from 1, so rows are
    ''' addressed as i - 1.
    ''' </summary>
    Private Sub TmrElapsedTimeUpdate_Tick(sender As Object, e As EventArgs) Handles tmrElapsedTimeUpdate.Tick
        If UpdateInhibit Then Exit Sub
        Dim i As Integer, j As Integer, strStatus As String, keySerial As String
        Dim KeyAgeInSeconds As Long
        For i = 1 To lvKeys.Items.Count
            keySerial = lvKeys.Items(i - 1).SubItems(1).Text
            strStatus = lvKeys.Items(i - 1).SubItems(3).Text
            If strStatus = "In Use" Or strStatus = "Checked Out" Then
                For j = 1 To UBound(pKeys)
                    If pKeys(j).KeySerial.ToUpper = keySerial.ToUpper Then Exit For
                Next
                ' When no serial matches, the For loop leaves j at UBound + 1, so this test
                ' detects a match. An unmatched row keeps its old text.
                If j <= UBound(pKeys) Then
                    If IsValidDate(pKeys(j).StatusDate) Then
                        KeyAgeInSeconds = DateDiff(DateInterval.Second, CDate(pKeys(j).StatusDate), Now())
                        lvKeys.Items(i - 1).SubItems(5).Text = SecondsToTime(CInt(KeyAgeInSeconds))
                    Else
                        lvKeys.Items(i - 1).SubItems(5).Text = ""
                    End If
                End If
            End If
        Next
    End Sub

    Public Function CMD_Add_License(ByVal strKeyfile As String, ByVal strSeed As String) As Integer
        On Error GoTo errHandler
        Dim result As String

        ' The command carries the encrypted data and the seed after the prefix, each introduced by
        ' ": ".
        result = WaitForServiceResponse("NCP_LICENSE_ADD: " & strKeyfile & ": " & strSeed, 5000)
        ' "ADD_SUCCESS" maps to 0 and "ADD_DUPLICATE" to 1. "ADD_FAIL", any other reply and a
        ' timeout's "" all map to 2.
        Select Case result
            Case "ADD_SUCCESS"
                Return 0
            Case "ADD_DUPLICATE"
                Return 1
            Case "ADD_FAIL"
                Return 2
            Case Else
                Return 2
        End Select

errHandler:
        Dim strMsg As String
        strMsg = "Error in frmMain::CMD_Add_License!  " & Err.Number & ", " & Err.Description
        AddToLog(strMsg)
        Return 1
    End Function

    Public Function CMD_License_Remove(ByVal keySerial As String) As Boolean
        On Error GoTo errHandler

        ' Returns True only for the exact "REMOVE_SUCCESS" reply. A timeout returns "", which
        ' gives False.
        Return WaitForServiceResponse("NCP_LICENSE_REMOVE:" & keySerial, 5000) = "REMOVE_SUCCESS"

errHandler:
        Dim strMsg As String
        strMsg = "Error in frmMain::CMD_License_Remove!  " & Err.Number & ", " & Err.Description
        AddToLog(strMsg)
    End Function

    Public Function CMD_License_Lock(ByVal keySerial As String) As Boolean
        On Error GoTo errHandler

        ' True only for the exact "LOCK_SUCCESS" reply.
        Return WaitForServiceResponse("NCP_LICENSE_LOCK:" & keySerial, 5000) = "LOCK_SUCCESS"

errHandler:
        Dim strMsg As String
        strMsg = "Error in frmMain::CMD_License_Lock!  " & Err.Number & ", " & Err.Description
        AddToLog(strMsg)
    End Function

    Public Function CMD_License_Reset(ByVal keySerial As String) As Boolean
        On Error GoTo errHandler

        ' True only for the exact "RESET_SUCCESS" reply.
        Return WaitForServiceResponse("NCP_LICENSE_RESET:" & keySerial, 5000) = "RESET_SUCCESS"

errHandler:
        Dim strMsg As String
        strMsg = "Error in frmMain::CMD_License_Reset!  " & Err.Number & ", " & Err.Description
        AddToLog(strMsg)
    End Function

    Public Sub SetAllowCheckoutFlag(ByVal newValue As Boolean)
        On Error GoTo errHandler
        Dim sVal As String
        sVal = "FALSE"
        If newValue Then sVal = "TRUE"

        ' Sends "TRUE" or "FALSE" and ignores the reply. Menu_Click reads the flag back afterwards
        ' to confirm it.
        Call WaitForServiceResponse("NCP_ALLOW_CHECKOUT: " & sVal, 5000)

        Exit Sub
errHandler:
        Dim msg As String = "Error in frmMain::SetAllowCheckoutFlag!  " & Err.Number & ", " & Err.Description
        AddToLog(msg)
    End Sub

    Public Function GetAllowCheckoutFlag() As Boolean
        On Error GoTo errHandler
        ' The same command with no value asks for the current setting. Only the exact
        ' "ALLOW_LICENSE_CHECKOUT_TRUE" reply counts as allowed.
        Return WaitForServiceResponse("NCP_ALLOW_CHECKOUT:", 5000) = "ALLOW_LICENSE_CHECKOUT_TRUE"

errHandler:
        Dim msg As String = "Error in frmMain::GetAllowCheckoutFlag!  " & Err.Number & ", " & Err.Description
        AddToLog(msg)
    End Function

    ''' <summary>
    ''' Runs only when the adapter chosen in the dialog differs from the current one. If any key is
    ''' IN_USE, the user must confirm first. The adapter description and IP address are then sent to
    ''' the service and the status bar is updated; the port is left unchanged.
    ''' </summary>
    Private Sub CMD_SetListenerIPAddress()
        frmNetworkAdapterSelection.ShowDialog()
        If frmNetworkAdapterSelection.strSelectedAdapter <> SelectedAdapter Then
            Dim i As Integer
            For i = 1 To UBound(pKeys)
                If pKeys(i).Status = StatusEnum.IN_USE Then Exit For
            Next
            ' The search loop ends at UBound + 1 when no key is in use, so a smaller i means at
            ' least one active client.
            If i <= UBound(pKeys) Then
                Dim result As MsgBoxResult
                result = MyMsgBox("Changing the listener IP address will cause the active clients to shut down!  Continue?",
                                vbYesNo + vbQuestion + vbDefaultButton1,
                                MyAppName, FormStartPosition.CenterScreen, 60000)
                If result <> vbYes Then Exit Sub
            End If
            SelectedAdapter = frmNetworkAdapterSelection.strSelectedAdapter
            SetListenerAdapterDescription(SelectedAdapter)
            '
            ListenerIPAddress = frmNetworkAdapterSelection.strSelectedIPAddress
            SetListenerIPAddress(ListenerIPAddress)
            '
            UpdateStatusBar()
        End If
    End Sub


    Public Sub SetListenerAdapterDescription(ByVal newValue As String)
        On Error GoTo errHandler

        Call WaitForServiceResponse("NCP_LISTENER_DESCRIPTION: " & newValue, 5000)

        Exit Sub
errHandler:
        Dim msg As String = "Error in frmMain::SetListenerAdapterDescription!  " & Err.Number & ", " & Err.Description
        AddToLog(msg)
    End Sub

    ''' <summary>
    ''' Returns the text after the first ":" in the reply, or the whole reply when it has none. For
    ''' example, "X:abc" gives "abc".
    ''' </summary>
    Public Function GetListenerAdapterDescription() As String
        On Error GoTo errHandler
        Dim result As String, idx As Integer

        result = WaitForServiceResponse("NCP_LISTENER_DESCRIPTION:", 5000)
        idx = InStr(result, ":")
        If idx > 0 Then result = Mid(result, idx + 1)

        Return result

errHandler:
        Dim msg As String = "Error in frmMain::GetListenerAdapterDescription!  " & Err.Number & ", " & Err.Description
        AddToLog(msg)
    End Function

    Public Sub SetListenerIPAddress(ByVal newValue As String)
        On Error GoTo errHandler

        Call WaitForServiceResponse("NCP_LISTENER_ADDRESS: " & newValue, 5000)

        Exit Sub
errHandler:
        Dim msg As String = "Error in frmMain::SetListenerIPAddress!  " & Err.Number & ", " & Err.Description
        AddToLog(msg)
    End Sub

    Public Function GetListenerIPAddress() As String
        On Error GoTo errHandler
        Dim result As String, idx As Integer

        result = WaitForServiceResponse("NCP_LISTENER_ADDRESS:", 5000)
        idx = InStr(result, ":")
        If idx > 0 Then result = Mid(result, idx + 1)

        Return result

errHandler:
        Dim msg As String = "Error in frmMain::GetListenerIPAddress!  " & Err.Number & ", " & Err.Description
        AddToLog(msg)
    End Function

    ''' <summary>
    ''' An empty entry, a value outside 1..65535, or the current port leaves everything untouched.
    ''' Val reads only the leading number, so "8080x" gives 8080 and "abc" gives 0, which is
    ''' rejected.
    ''' </summary>
    Private Sub CMD_SetListenerPortNumber()
        Dim userEntry As String
        userEntry = MyInputBox("Enter the port number to listen on ( 1 - 65535 ):",
                                MyAppName, CStr(ListenerPortNumber),
                                FormStartPosition.CenterScreen, 60000)
        If userEntry = "" Then GoTo endSub
        If Val(userEntry) < 1 Or Val(userEntry) > 65535 Then GoTo endSub
        If ListenerPortNumber = Val(userEntry) Then GoTo endSub
        ListenerPortNumber = CInt(Val(userEntry))
        SetListenerPortNumber(ListenerPortNumber)
        UpdateStatusBar()
endSub:
    End Sub

    Public Sub SetListenerPortNumber(ByVal newValue As Integer)
        On Error GoTo errHandler

        Call WaitForServiceResponse("NCP_LISTENER_PORT: " & newValue, 5000)

        Exit Sub
errHandler:
        Dim msg As String = "Error in frmMain::SetListenerPortNumber!  " & Err.Number & ", " & Err.Description
        AddToLog(msg)
    End Sub

    Public Function GetListenerPortNumber() As String
        On Error GoTo errHandler
        Dim result As String, idx As Integer

        result = WaitForServiceResponse("NCP_LISTENER_PORT:", 5000)
        idx = InStr(result, ":")
        ' GetDblValue is given the reply and the position of the first colon.
        If idx > 0 Then result = GetDblValue(result, idx, False)

        Return result

errHandler:
        Dim msg As String = "Error in frmMain::GetListenerPortNumber!  " & Err.Number & ", " & Err.Description
        AddToLog(msg)
    End Function

    ''' <summary>
    ''' A file-based request and reply on the UI thread. Stale command and reply files are deleted,
    ''' the command is written to UICMDFile, and the loop checks for UIReplyFile every 100 ms until
    ''' intTimeout. The form cannot repaint during the wait, which is why callers refresh the status
    ''' bar first. With the default timeout of 0, the loop still sleeps once and checks once.
    ''' </summary>
    Private Function WaitForServiceResponse(ByVal strMessage As String, Optional intTimeout As Integer = 0) As String
        Dim strResponse As String

        ' Cleared on every call, so the flag describes only this call.
        UIResponseTimeout = False

        '
        ' clear any stale commands and replies
        Try
            MyFileDelete(UICMDFile)
            MyFileDelete(UIReplyFile)
            '
            ' Write the command to the file
            File.WriteAllText(UICMDFile, strMessage)
            '
            ' wait until the service answers the phone
            Dim SW As New Stopwatch
            SW.Start()
            Do
                Thread.Sleep(100)
                If File.Exists(UIReplyFile) Then Exit Do
            Loop Until SW.ElapsedMilliseconds >= intTimeout
        Catch ex As Exception
            '
            ' should not occur...
        End Try
        '
        ' if no reply then timeout...
        Try
            ' With no reply, the flag is set and the unanswered command file is removed, so the
            ' service does not act on it later. The caller receives "".
            If Not File.Exists(UIReplyFile) Then
                UIResponseTimeout = True
                '
                ' service failed to respond, clean up garbage files...
                MyFileDelete(UICMDFile)
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try

        '
        ' allow file writer to finish...
        Thread.Sleep(100)
        ' The extra 100 ms sleep above lets the reply file be completed; the read itself then has
        ' up to 2 s.
        strResponse = GetServiceReply(2000)
        Return strResponse
    End Function

    ''' <summary>
    ''' Polls until iTimeout for the reply file and reads all of it. Each exception on reading (for
    ''' example, the file still in use) costs a 50 ms pause, and 10 of them end the wait early. The
    ''' reply file is deleted in every case, and "" is returned if it was never read.
    ''' </summary>
    Private Function GetServiceReply(ByVal iTimeout As Integer) As String
        Dim ErrCnt As Integer = 0
        Dim Reply As String = ""
        '
        Dim SW As New Stopwatch
        SW.Start()
        Do
            Try
                If File.Exists(UIReplyFile) Then
                    Reply = File.ReadAllText(UIReplyFile)
                    Exit Do
                End If
            Catch ex As Exception
                Thread.Sleep(50)
                ErrCnt += 1
            End Try
            If ErrCnt >= 10 Then
                Exit Do
            End If
        Loop Until SW.ElapsedMilliseconds >= iTimeout
        '
        ' since we got a response, get rid of the file
        MyFileDelete(UIReplyFile)
        '
        Return Reply
    End Function

End Class
