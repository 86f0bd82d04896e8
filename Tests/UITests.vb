Imports SZ = SolteZo

''' <summary>
''' The jobs of the manager UI, SolteZo (S1 - S16), through its own FrmMain and modules against the
''' running service, and the rules they rest on. Where a job opens a modal dialog, the code beneath
''' it is tested; bClosing lets a message box that is not the subject return at once.
''' </summary>
Public Class UITests

    ''' <summary>
    ''' Reading Service.Folder starts the service before these tests run.
    ''' </summary>
    Private Shared ReadOnly Folder As String = Service.Folder

    Private Shared Function UILog() As String
        ' Unlike Service.Log, this throws if the UI log does not exist yet.
        Return File.ReadAllText(Path.Combine(Folder, "C:\SolteZo", "Logs", "soltezo_ui_log.txt"))
    End Function

    Private Shared Sub Quietly(action As Action)
        SZ.bClosing = True
        Try
            action()
        Finally
            ' Restored in Finally, so a failing action cannot leave later dialogs returning at
            ' once.
            SZ.bClosing = False
        End Try
    End Sub

    <Fact> Public Sub S1_StartShowsTheTableOrThatTheServiceIsDown()
        Using f As New SZ.FrmMain
            f.Show()
            Assert.Equal(0, f.lvKeys.Items.Count)
            ' A fresh service has an empty table, so every count in the status text is 0.
            Assert.StartsWith("0 Licenses,  0 In Use,  0 Checked Out,  0 Locked,  0 Available,  0 Hidden", f.stStatus.Text)
            Assert.Equal("127.0.0.1 : " & Service.Port, f.stListener.Text)
            ' A status update as the service writes it to ui.update reaches the key table.
            Dim seed As String = SZ.GetVolumeSN()
            Dim update As String = Service.Private_(f, "EncryptLicense", "0401-0300-0000ABCD-12" & vbTab & "IN_USE" & vbTab & "HOST:1.2.3.4" & vbTab & Now & vbTab, "", seed)
            ' Index 0 is unused because the table is 1-based, so one key needs an upper bound of
            ' 1.
            ReDim SZ.pKeys(1)
            SZ.pKeys(1).KeySerial = "0401-0300-0000ABCD-12"
            SZ.pKeys(1).Status = SZ.StatusEnum.AVAILABLE
            ' The update reaches the key whose serial matches, changing its status from AVAILABLE
            ' and filling its client address from the HOST field.
            Service.Private_(f, "LicenseStatusUpdate", "UPDATE_STATUS: " & seed & " " & update.ToUpper)
            Assert.Equal(SZ.StatusEnum.IN_USE, SZ.pKeys(1).Status)
            Assert.Equal("1.2.3.4", SZ.pKeys(1).ClientIP)
            ' The key table is shared, so it is emptied again for the other tests.
            ReDim SZ.pKeys(0)
        End Using
        ' A folder holding only an empty Service subfolder; Parent.Parent steps from Service back
        ' up to the new GUID folder.
        Dim empty As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"), "C:\SolteZo", "Service")).Parent.Parent.FullName
        Directory.SetCurrentDirectory(empty)
        Try
            Using f As New SZ.FrmMain
                f.CMD_Get_License_File()
                ' No service answers in that folder, so the status bar reports it as unreachable.
                Assert.Equal("Could not connect to LORVIRA service     ", f.stStatus.Text)
            End Using
        Finally
            ' Restored in Finally, because later tests reach the service through the current
            ' directory.
            Directory.SetCurrentDirectory(Folder)
        End Try
    End Sub

    <Fact> Public Sub S2_ImportedLineIsSentToTheServiceWhichRefusesAKeyThatFailsTheCheck()
        Using f As New SZ.FrmMain
            Dim seed As String = SZ.GetVolumeSN()
            ' The key in this record fails the check, so CMD_Add_License returns 2.
            Dim line As String = Service.Private_(f, "EncryptLicense", "ABCD-EFGH-JKLMTest User::AVAILABLE::::" & Now, "", seed)
            Assert.Equal(2, f.CMD_Add_License(line, seed))
            ' File > Import with a short line: each line is counted and the updates go on.
            Dim importFile As String = Path.Combine(Folder, "import.txt")
            ' Two lines: one too short, and one with a key, a name and a comment after the
            ' semicolon; both end up rejected.
            File.WriteAllText(importFile, "abc" & vbCrLf & "ABCDEFGHJKLM Test User;comment" & vbCrLf)
            ' The open dialog is modal, so the answer comes from a timer that fires while the
            ' dialog runs.
            Dim t As New Timer With {.Interval = 500}
            AddHandler t.Tick, Sub()
                                   ' Mono's open dialog, answered as a user would: file name, then Open.
                                   t.Stop()
                                   ' The dialog form's private "owner" field holds the FileDialog
                                   ' that opened it.
                                   Dim dlg As FileDialog = Hidden(Application.OpenForms(Application.OpenForms.Count - 1), "owner")
                                   DirectCast(Hidden(dlg, "fileNameComboBox"), ComboBox).Text = importFile
                                   GetType(FileDialog).GetMethod("OnClickOpenSaveButton", Flags).Invoke(dlg, {Nothing, EventArgs.Empty})
                               End Sub
            t.Start()
            Quietly(Sub() Service.Private_(f, "ImportLicenseFile"))
            ' Only the log written since the last import began is checked.
            Dim log As String = UILog().Substring(UILog().LastIndexOf("Importing from:"))
            Assert.Contains("2 Invalid Licenses Rejected", log)
            ' UpdateInhibit is back to False afterwards, so status updates resume.
            Assert.False(CBool(Hidden(f, "UpdateInhibit")))
        End Using
    End Sub

    Private Const Flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance

    ''' <summary>Reads a private field, declared on the object's type or on FileDialog.</summary>
    Private Shared Function Hidden(target As Object, name As String) As Object
        ' Mono keeps these fields private on FileDialog itself, and GetField does not return
        ' private fields of a base type, so any FileDialog is looked up on that base class.
        Dim t As Type = If(TypeOf target Is FileDialog, GetType(FileDialog), target.GetType())
        Return t.GetField(name, Flags).GetValue(target)
    End Function

    <Fact> Public Sub S3_ExportSaysNothingToExportAndItsLinesReadBack()
        Using f As New SZ.FrmMain
            Quietly(Sub() Service.Private_(f, "ExportLicenseFile"))
        End Using
        ' The table is empty, so export logs this and writes nothing.
        Assert.Contains("Nothing to export!", UILog())
        Dim items() As String = SZ.CSVItemsToArray("""Test, User"",""ABCDEFGHJKLM"",""0401-0300-0000ABCD-12"",""EvnoLio v3.00"",""Available"","""",""12/15/2026 12:00:00""")
        ' Element 0 is skipped; quoted items keep their commas, and an empty pair of quotes gives
        ' an empty item.
        Assert.Equal({"Test, User", "ABCDEFGHJKLM", "0401-0300-0000ABCD-12", "EvnoLio v3.00", "Available", "", "12/15/2026 12:00:00"}, items.Skip(1))
    End Sub

    <Fact> Public Sub S4_ExitDisconnectsAndSavesTheColumns()
        ' This form is not in a Using block because Close on a shown form disposes it.
        Dim f As New SZ.FrmMain
        f.Show()
        f.lvKeys.Columns(0).Width = 211
        Try
            f.Close()
        Finally
            ' bClosing is cleared however Close ends, so later message boxes and input boxes wait
            ' normally.
            SZ.bClosing = False
        End Try
        Service.WaitForLog(Folder, "The UI is disconnecting...")
        ' Column widths are saved under 1-based names, so column 0 is stored as "Column 1".
        Assert.Equal("211", GetSetting("SolteZo.v3", "General", "Column 1", ""))
        Using a As New Form, b As New Form
            a.SetBounds(100, 100, 300, 200)
            b.SetBounds(100, 100, 300, 200)
            Assert.True(SZ.FormOverlaps(a, b))
            b.SetBounds(400, 100, 300, 200)
            ' a spans x from 100 to 400 and b now starts at 400; touching edges count as no
            ' overlap.
            Assert.False(SZ.FormOverlaps(a, b))
        End Using
    End Sub

    <Fact> Public Sub S5_AddLicenseRefusesEmptyFieldsAndKeysThatFailTheCheck()
        Using f As New SZ.FrmMain
            Assert.Equal(2, f.AddLicense("", "ABCD-EFGH-JKLM"))
            ' A key of one space is refused just like an empty name.
            Assert.Equal(2, f.AddLicense("Test User", " "))
            Assert.Equal(2, f.AddLicense("Test User", "ABCD-EFGH-JKLM"))
        End Using
    End Sub

    <Fact> Public Sub S6_ClipboardNameAndKeyLinesAreCounted()
        ' Only the "Name:" and "Key:" lines form a license; the heading and blank lines are not
        ' counted.
        Clipboard.SetText("Licenses" & vbCrLf & "Name: Test User" & vbCrLf & "Key: ABCD-EFGH-JKLM" & vbCrLf & vbCrLf)
        Using f As New SZ.FrmMain
            Quietly(Sub() Service.Private_(f, "AddLicenseFromClipboard"))
        End Using
        Assert.Contains("0 Licenses Added", UILog())
        Assert.Contains("1 Invalid Licenses Rejected", UILog())
    End Sub

    <Fact> Public Sub S7_UnknownSerialIsNotRemovedLockedOrReset()
        Using f As New SZ.FrmMain
            Assert.False(f.CMD_License_Remove("0401-0300-00000000-1"))
            Assert.False(f.CMD_License_Lock("0401-0300-00000000-1"))
            Assert.False(f.CMD_License_Reset("0401-0300-00000000-1"))
        End Using
    End Sub

    <Fact> Public Sub S8_AllowCheckoutTogglesTheServiceSetting()
        Using f As New SZ.FrmMain
            f.Show()
            Dim was As Boolean = f.mnuLicenseAllowCheckout.Checked
            f.mnuLicenseAllowCheckout.PerformClick()
            Assert.Equal(Not was, f.mnuLicenseAllowCheckout.Checked)
            ' GetAllowCheckoutFlag asks the service, so the click changed the service setting and
            ' not just the check mark.
            Assert.Equal(Not was, f.GetAllowCheckoutFlag())
            ' The second click restores the setting for the other tests.
            f.mnuLicenseAllowCheckout.PerformClick()
            Assert.Equal(was, f.GetAllowCheckoutFlag())
        End Using
    End Sub

    <Fact> Public Sub S9_ListenerAdapterAndAddressGoToTheService()
        Service.Ask("NCP_ALLOW_CHECKOUT:") ' waits until a listener restart is over
        Using f As New SZ.FrmMain
            f.SetListenerAdapterDescription("S9 adapter")
            ' The description is set to a new value and then back, and both changes must reach the
            ' service log.
            f.SetListenerAdapterDescription("lo")
            f.SetListenerIPAddress("127.0.0.1")
        End Using
        Service.WaitForLog(Folder, "The setting ""Listener Adapter Description"" was changed to:  ""S9 adapter""")
        Service.WaitForLog(Folder, "The setting ""Listener Adapter Description"" was changed to:  ""lo""")
        ' The listener still answers after the address is set again.
        Assert.Equal("NO_LICENSE", Service.Tcp("NCP_LICENSE_REQUEST:040300:SEED1234:USER:127.0.0.1"))
    End Sub

    <Fact> Public Sub S10_ListenerPortGoesToTheService()
        Using f As New SZ.FrmMain
            f.SetListenerPortNumber(Service.Port + 4)
            ' Waiting for the log line and then for an Ask answer lets the move finish before the
            ' port is set back.
            Service.WaitForLog(Folder, "The setting ""Listener Port Number"" was changed to " & Service.Port + 4)
            Service.Ask("NCP_ALLOW_CHECKOUT:")
            f.SetListenerPortNumber(Service.Port)
        End Using
        ' This Ask both confirms the main port and sets it again if needed.
        Assert.Equal("LISTENER_PORT:" & Service.Port, Service.Ask("NCP_LISTENER_PORT: " & Service.Port))
    End Sub

    <Fact> Public Sub S11_ViewEvnoLioTogglesAndIsRemembered()
        Using f As New SZ.FrmMain
            f.Show()
            Dim was As Boolean = f.mnuViewEvnoLio.Checked
            f.mnuViewEvnoLio.PerformClick()
            Assert.Equal(Not was, f.mnuViewEvnoLio.Checked)
            ' The setting stores the Boolean as a number: True becomes "-1" and False becomes "0".
            Assert.Equal(CStr(CLng(Not was)), GetSetting("SolteZo.v3", "General", "View Keys 04", ""))
            f.mnuViewEvnoLio.PerformClick()
            Assert.Equal(was, f.mnuViewEvnoLio.Checked)
        End Using
    End Sub

    <Fact> Public Sub S12_SortByColumnAndReverse()
        Dim keys(3) As SZ.EvnoLioLicense
        keys(1).KeyName = "b" : keys(1).Status = SZ.StatusEnum.IN_USE
        keys(2).KeyName = "C" : keys(2).Status = SZ.StatusEnum.LOCKED
        keys(3).KeyName = "a" : keys(3).Status = SZ.StatusEnum.AVAILABLE
        ' Index 0 is skipped; sorting on column 0 ignores case, so "C" comes after "b" even though
        ' it sorts first by character code.
        Assert.Equal({"a", "b", "C"}, SZ.SortKeyTable(keys, 0, True).Skip(1).Select(Function(k) k.KeyName))
        Assert.Equal({"C", "b", "a"}, SZ.SortKeyTable(keys, 0, False).Skip(1).Select(Function(k) k.KeyName))
        Assert.Equal({"C", "a", "b"}, SZ.SortKeyTable(keys, 3, True).Skip(1).Select(Function(k) k.KeyName))
        Assert.Equal({"b", "C", "a"}, SZ.SortKeyTable(keys, 5, True).Skip(1).Select(Function(k) k.KeyName))
        Dim names() As String = {"", "b", "a", "b"}
        ' The 5 s limit makes a sort that does not finish fail rather than hang.
        Assert.True(Threading.Tasks.Task.Run(Sub() SZ.SortStringArray(names, False)).Wait(5000))
        ' Element 0 stays in place, so only items 1 to 3 are sorted, in descending order with both
        ' "b" entries kept.
        Assert.Equal({"", "b", "b", "a"}, names)
    End Sub

    <Fact> Public Sub S13_AboutShowsTheVersion()
        Assert.Equal("EvnoLio Network License Manager v3.00", SZ.MyAppVersion)
        Using s As New SZ.frmSplash
            s.Show()
            Assert.Equal(SZ.MyAppVersion, s.lblVersion.Text)
        End Using
    End Sub

    <Fact> Public Sub S14_TrayIconRestoresAndMenuHoverShowsAHint()
        Using f As New SZ.FrmMain
            f.Show()
            ' Without a window manager Xvfb cannot minimise; the tray icon is shown as Resize would.
            f.NotifyIcon1.Visible = True
            ' With the icon showing, as after a minimise, a double-click restores the window and
            ' hides the icon again.
            Service.Private_(f, "NotifyIcon1_DoubleClick", f.NotifyIcon1, EventArgs.Empty)
            Assert.Equal(FormWindowState.Normal, f.WindowState)
            Assert.False(f.NotifyIcon1.Visible)
            ' Entering a menu item puts its hint in the status strip.
            Service.Private_(f.mnuFileExit, "OnMouseEnter", EventArgs.Empty)
            Assert.Equal("Close this application", f.stMsg.Text)
        End Using
    End Sub

    <Fact> Public Sub S15_MessageAndInputBoxesTimeOut()
        ' With no answer within 300 ms the result is Abort, not the OK of an OkOnly box.
        Assert.Equal(MsgBoxResult.Abort, SZ.MyMsgBox("Timeout test", MsgBoxStyle.OkOnly, "Test", FormStartPosition.CenterScreen, 300))
        ' A timed-out input box returns an empty string, not its default of "50000".
        Assert.Equal("", SZ.MyInputBox("Timeout test", "Test", "50000", FormStartPosition.CenterScreen, 300))
    End Sub

    <Fact> Public Sub S16_LogIsWrittenAndItsFolderCleaned()
        SZ.AddToLog("S16 log line")
        Assert.Contains("S16 log line", UILog())
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))).FullName
        For i As Integer = 1 To 12
            Dim p As String = Path.Combine(dir, "soltezo_ui_log_" & i & ".txt")
            File.WriteAllText(p, "")
            ' Write times run from half a day ago for file 1 to 10.5 days ahead for file 12.
            File.SetLastWriteTime(p, Now.AddDays(i - 1.5))
        Next
        Dim cleanup = Threading.Tasks.Task.Run(Function() SZ.CleanupFolder(dir, "soltezo_ui_log*.txt", 10))
        Assert.True(cleanup.Wait(10000))
        ' Keeping 10 of 12 removes the two oldest by write time, which are files 1 and 2.
        Assert.Equal(2, cleanup.Result)
        Assert.False(File.Exists(Path.Combine(dir, "soltezo_ui_log_2.txt")))
        Assert.True(File.Exists(Path.Combine(dir, "soltezo_ui_log_3.txt")))
    End Sub

    <Fact> Public Sub KeyTableKeepsOnlyKeysThatPassTheCheck()
        Dim count As Integer
        ' A count of 2, then six tab-separated fields for each of two keys, neither of which
        ' passes the check.
        Dim table As String = "2" & vbTab & "A" & vbTab & "ABCDEFGHJKLM" & vbTab & "AVAILABLE" & vbTab & vbTab & "0" & vbTab & Now & vbTab &
            "B" & vbTab & "MLKJHGFEDCBA" & vbTab & "1" & vbTab & "HOST:1.2.3.4" & vbTab & "60" & vbTab & Now & vbTab & vbTab
        ' The result keeps only slot 0, yet count still reports the 2 that the table declared.
        Assert.Equal(0, UBound(SZ.GetKeyTable(table, count)))
        Assert.Equal(2, count)
        ' A table of "0" with no keys gives the same empty result and a count of 0.
        Assert.Equal(0, UBound(SZ.GetKeyTable("0" & vbTab & vbTab, count)))
        Assert.Equal(0, count)
    End Sub

    <Fact> Public Sub UIEncryptionIsReadByTheService()
        Dim sent As String = Service.Private_(New SZ.FrmMain, "EncryptLicense", "ABCD-EFGH-JKLM", "Test User", "1234ABCD")
        ' The service decrypts what the UI encrypted with the same seed, giving the key and the
        ' name run together.
        Assert.Equal("ABCD-EFGH-JKLMTest User", Service.Private_(New ValsaVan.FrmMain, "DecryptLicense", sent, "1234ABCD"))
    End Sub

    <Fact> Public Sub StatusTextAndAddresses()
        Assert.Equal("In Use", SZ.StatusToString(SZ.StatusEnum.IN_USE))
        Assert.Equal("Checked Out", SZ.StatusToString("CHECKED_OUT"))
        ' The string overload matches the enum name exactly, so lower-case "in_use" is unknown and
        ' gives "None".
        Assert.Equal("None", SZ.StatusToString("in_use"))
        Assert.True(SZ.IsValidIP("127.0.0.1"))
        Assert.False(SZ.IsValidIP("127.0.0.256"))
        ' An address needs four parts, each from 0 to 255.
        Assert.False(SZ.IsValidIP("127.0.1"))
        ' Parts are compared as numbers, so leading zeros do not matter.
        Assert.True(ValsaVan.IsSameIP("127.000.0.1", "127.0.0.1"))
        Assert.False(ValsaVan.IsSameIP("127.0.0.1", "127.0.0.2"))
        Assert.Equal(31.0, SZ.Base16To10("&H1F"))
        Assert.Equal("1d: 1h: 01m: 01s", SZ.SecondsToTime(90061))
    End Sub

    <Fact> Public Sub UniqueFileNameCountsUp()
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))).FullName
        File.WriteAllText(Path.Combine(dir, "log.txt"), "")
        File.WriteAllText(Path.Combine(dir, "log_001.txt"), "")
        ' The suffix goes before the extension and counts past numbers already taken: log_001
        ' exists, so the result is log_002.
        Assert.Equal(Path.Combine(dir, "log_002.txt"), SZ.GetUniqueFileName(Path.Combine(dir, "log.txt")))
        File.WriteAllText(Path.Combine(dir, "log"), "")
        ' Without an extension, the suffix is simply appended.
        Assert.Equal(Path.Combine(dir, "log_001"), SZ.GetUniqueFileName(Path.Combine(dir, "log")))
    End Sub
End Class
