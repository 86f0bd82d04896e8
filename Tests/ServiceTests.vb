Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports VV = ValsaVan

''' <summary>The jobs of the service, ValsaVan (V1 - V12), and the rules they rest on.</summary>
Public Class ServiceTests

    ''' <summary>
    ''' Reading Service.Folder runs Service's shared initialisers, so the service is up before any
    ''' test here.
    ''' </summary>
    Private Shared ReadOnly Folder As String = Service.Folder

    <Fact> Public Sub V1_StartMakesFoldersLogsAdaptersAndListens()
        Assert.True(File.Exists(Path.Combine(Folder, "C:\SolteZo", "Logs", "valsavan_log.txt")))
        Dim log As String = Service.Log()
        Assert.Contains("Network adapter summary:", log)
        Assert.Contains("""lo""                        :  127.0.0.1", log)
        ' Launch(Nothing) wrote no key file, so the main service starts without one.
        Assert.Contains("No keyfile was found!", log)
        Assert.Contains("Started main TCP listener at:  ""127.0.0.1:" & Service.Port & """", log)
        Assert.Contains("UI command file monitoring has been enabled...", log)
    End Sub

    <Fact> Public Sub V2_LicenseTableGoesToTheUIAndConnectsIt()
        Dim reply As String = Service.Ask("NCP_GET_LICFILE")
        ' The reply starts with the volume serial padded to eight characters, for example "1A2B3C"
        ' becomes "001A2B3C"; the rest is the table encrypted with that serial.
        Dim seed As String = reply.Substring(0, 8)
        Assert.Equal(VV.GetVolumeSN().PadLeft(8, "0"c), seed)
        Dim plain As String = Service.Private_(New SolteZo.FrmMain, "DecryptLicense", Mid(reply, 9), seed)
        ' An empty table: a count of 0 and nothing after it.
        Assert.Equal("0" & vbTab & vbTab, plain)
        ' Fetching the table is what makes the service log the UI as connected.
        Service.WaitForLog(Folder, "The UI is connected...")
        Service.Ask("NCP_UI_DISCONNECT")
        Service.WaitForLog(Folder, "The UI is disconnecting...")
    End Sub

    <Fact> Public Sub V3_AddingAKeyThatFailsTheCheckIsRefused()
        Dim seed As String = VV.GetVolumeSN()
        Dim key As String = Service.Private_(New SolteZo.FrmMain, "EncryptLicense", "ABCD-EFGH-JKLM", "Test User", seed)
        ' The key fails the check, so even a well-formed request is refused; a payload that is not
        ' the expected ciphertext and an empty one are refused too.
        Assert.Equal("ADD_FAIL", Service.Ask("NCP_LICENSE_ADD: " & key & ": " & seed))
        Assert.Equal("ADD_FAIL", Service.Ask("NCP_LICENSE_ADD: 41 42: " & seed))
        Assert.Equal("ADD_FAIL", Service.Ask("NCP_LICENSE_ADD:"))
    End Sub

    <Fact> Public Sub V4_UnknownSerialCannotBeRemovedLockedOrReset()
        Assert.Equal("REMOVE_FAILURE", Service.Ask("NCP_LICENSE_REMOVE:0401-0300-00000000-1"))
        Assert.Equal("LOCK_FAILURE", Service.Ask("NCP_LICENSE_LOCK:0401-0300-00000000-1"))
        Assert.Equal("RESET_FAILURE", Service.Ask("NCP_LICENSE_RESET:"))
    End Sub

    <Fact> Public Sub V5_SettingsAnswerTheirValueAndAPortChangeMovesTheListener()
        Assert.Equal("ALLOW_LICENSE_CHECKOUT_TRUE", Service.Ask("NCP_ALLOW_CHECKOUT: TRUE"))
        ' An empty value answers the current setting without changing it, so it is still TRUE
        ' here.
        Assert.Equal("ALLOW_LICENSE_CHECKOUT_TRUE", Service.Ask("NCP_ALLOW_CHECKOUT:"))
        Assert.Equal("ALLOW_LICENSE_CHECKOUT_FALSE", Service.Ask("NCP_ALLOW_CHECKOUT: FALSE"))
        Assert.Equal("LISTENER_DESCRIPTION:lo", Service.Ask("NCP_LISTENER_DESCRIPTION: lo"))
        Assert.Equal("LISTENER_ADDRESS:127.0.0.1", Service.Ask("NCP_LISTENER_ADDRESS: 127.0.0.1"))
        Assert.Equal("LISTENER_PORT:" & Service.Port + 3, Service.Ask("NCP_LISTENER_PORT: " & Service.Port + 3))
        Try
            Assert.Equal("NO_LICENSE", Service.Tcp("NCP_LICENSE_REQUEST:040300:SEED1234:USER:127.0.0.1", Service.Port + 3))
        Finally
            ' Moving back in Finally keeps later tests that use Service.Port working, even if the
            ' request above fails.
            Assert.Equal("LISTENER_PORT:" & Service.Port, Service.Ask("NCP_LISTENER_PORT: " & Service.Port))
        End Try
        Assert.Contains("The setting ""Listener Port Number"" was changed to " & Service.Port + 3, Service.Log())
    End Sub

    <Fact> Public Sub V6_ARequestWithoutAMatchingLicenseGetsNoLicense()
        Assert.Equal("NO_LICENSE", Service.Tcp("NCP_LICENSE_REQUEST:040300:SEED1234:USER:127.0.0.1"))
        Service.WaitForLog(Folder, "Request for license type 040300 from USER, no licenses available")
    End Sub

    <Fact> Public Sub V7_RefreshOfAnUnknownSerialFails()
        Assert.Equal("REFRESH_FAILURE", Service.Tcp("NCP_LICENSE_REFRESH:0401-0300-00000000-1"))
        Assert.Equal("REFRESH_FAILURE", Service.Tcp("NCP_LICENSE_REFRESH:"))
    End Sub

    <Fact> Public Sub V8_CheckoutFollowsTheSettingAndCheckinNeedsAValidKey()
        Service.Ask("NCP_ALLOW_CHECKOUT: FALSE")
        ' The setting is checked before the serial: once checkout is allowed, the same unknown
        ' serial gets a different refusal.
        Assert.Equal("CHECKOUT_NOT_ALLOWED", Service.Tcp("NCP_LICENSE_CHECKOUT:0401-0300-00000000-1"))
        Service.Ask("NCP_ALLOW_CHECKOUT: TRUE")
        Try
            Assert.Equal("CHECKOUT_FAIL", Service.Tcp("NCP_LICENSE_CHECKOUT:0401-0300-00000000-1"))
        Finally
            ' Checkout is switched off again in Finally, leaving it as V5 left it.
            Service.Ask("NCP_ALLOW_CHECKOUT: FALSE")
        End Try
        Assert.Equal("CHECKIN_FAIL", Service.Tcp("NCP_LICENSE_CHECKIN:ABCD:61 62 63:HOST:127.0.0.1"))
        ' Release sends nothing back, so Tcp returns an empty string after its 3 s read timeout or
        ' when the connection closes.
        Assert.Equal("", Service.Tcp("NCP_LICENSE_RELEASE:0401-0300-00000000-1"))
    End Sub

    <Fact> Public Sub V9_DiscoveryAnswersWithTheListenerAddress()
        ' The test listens on Port + 1 and asks at Port + 2; the answer names the listener address
        ' saved in Start.
        Using u As New UdpClient(New IPEndPoint(IPAddress.Loopback, Service.Port + 1))
            u.Client.ReceiveTimeout = 8000
            Dim b = Encoding.ASCII.GetBytes("NCP_GET_SERVER_HOSTNAME")
            u.Send(b, b.Length, "127.0.0.1", Service.Port + 2)
            Dim from As IPEndPoint = Nothing
            Assert.Equal("HOSTNAME: 127.0.0.1", Encoding.ASCII.GetString(u.Receive(from)))
        End Using
        ' The update timer still runs when startup stopped before the UDP listener was made.
        Using svc As New VV.FrmMain
            GetType(VV.FrmMain).GetField("TMRAutoSave", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(svc, Now)
            ' The tick is called directly, with the form itself as sender, on a FrmMain whose
            ' startup never ran.
            Service.Private_(svc, "TmrUpdate_Tick", svc, EventArgs.Empty)
            Assert.True(svc.tmrUpdate.Enabled)
        End Using
    End Sub

    <Fact> Public Sub V10_LicenseFileIsSavedWithTheMachineKeyAndReadAtStart()
        Dim svc As New VV.FrmMain
        Dim own As String = Path.Combine(Folder, "C:\SolteZo", "Service", "evnolio_license.key")
        ' The main service's key file, decrypted with this machine's key, holds only a tab.
        Assert.Equal(vbTab, Service.Private_(svc, "DecryptLicenseFile", own))
        Dim tmp As String = Path.GetTempFileName()
        ' One tab-separated record holding a name, a key, a status and a time, with empty fields
        ' between them.
        Service.Private_(svc, "EncryptLicenseFile", tmp, "Test User" & vbTab & "ABCDEFGHJKLM" & vbTab & "AVAILABLE" & vbTab & vbTab & Now & vbTab & vbTab)
        Dim second As String = Service.Launch(File.ReadAllText(tmp))
        ' The second service loads the file but reports no keys, so the record written above is
        ' not kept as a key.
        Assert.Contains("The keyfile has been loaded:  there are no keys in the keyfile...", Service.Log(second))
        ' Running.Last is the second service; killing it leaves only the main one.
        Service.Running.Last.Kill()
    End Sub

    <Fact> Public Sub V11_AdapterWatchFindsTheListenerSettings()
        VV.GetNetworkAdapters()
        ' A match returns its positive position in myNetworkAdapters and no match returns 0; the
        ' loopback adapter's description and address give the same position.
        Dim lo As Integer = VV.IsSavedDescription("lo")
        Assert.True(lo > 0)
        Assert.Equal(lo, VV.IsSavedIPAddress("127.0.0.1"))
        Dim last As VV.NetworkAdapterInfoStruct = VV.myNetworkAdapters(VV.myNetworkAdapterCount)
        ' The last filled entry, at myNetworkAdapterCount, is found too, so the search reaches the
        ' upper end.
        Assert.True(VV.IsSavedDescription(last.Description) > 0)
        Assert.Equal(0, VV.IsSavedDescription("no such adapter"))
        Assert.Equal(0, VV.IsSavedIPAddress("10.99.99.99"))
    End Sub

    <Fact> Public Sub V12_LogRotatesPast10MBAndFormPositionIsKept()
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))).FullName
        Dim logFile As String = Path.Combine(dir, "valsavan_log.txt")
        Dim keep As Integer = VV.MaxLogFileSize
        ' With a limit of 5, the second write finds the log too big and moves it aside; the limit
        ' is shared, so Finally puts it back.
        VV.MaxLogFileSize = 5
        Try
            VV.WriteLogMessage(logFile, "first line")
            VV.WriteLogMessage(logFile, "second line")
        Finally
            VV.MaxLogFileSize = keep
        End Try
        Assert.Equal("first line" & vbCrLf, File.ReadAllText(Path.Combine(dir, "valsavan_log_001.txt")))
        Assert.Equal("second line" & vbCrLf, File.ReadAllText(logFile))
        File.WriteAllText(Path.Combine(dir, "valsavan_log"), "")
        Assert.Equal(Path.Combine(dir, "valsavan_log_001"), VV.GetUniqueFileName(Path.Combine(dir, "valsavan_log")))
        For i As Integer = 1 To 12
            File.WriteAllText(Path.Combine(dir, "valsavan_" & i & ".txt"), "")
            ' Write times run from half a day ago for file 1 to 10.5 days ahead for file 12.
            File.SetLastWriteTime(Path.Combine(dir, "valsavan_" & i & ".txt"), Now.AddDays(i - 1.5))
        Next
        Dim cleanup = Threading.Tasks.Task.Run(Function() VV.CleanupFolder(dir, "valsavan_*.txt", 10))
        Assert.True(cleanup.Wait(10000))
        ' The pattern also matches the two log files made above, so 14 files with 10 kept loses 4:
        ' by write time the oldest are valsavan_1, the two log files and valsavan_2, which leaves
        ' valsavan_3.
        Assert.Equal(4, cleanup.Result)
        Assert.True(File.Exists(Path.Combine(dir, "valsavan_3.txt")))

        Using f As New Form With {.Name = "PositionTest", .StartPosition = FormStartPosition.Manual}
            f.SetBounds(40, 50, 300, 200)
            VV.SaveFormPosition(f)
            f.SetBounds(0, 0, 100, 100)
            VV.RestoreFormPosition(f)
            Assert.Equal(New Drawing.Rectangle(40, 50, 300, 200), f.Bounds)
        End Using
    End Sub

    <Fact> Public Sub StatusNamesReadBack()
        For Each s As VV.StatusEnum In [Enum].GetValues(GetType(VV.StatusEnum))
            Assert.Equal(s, VV.StringToStatus(VV.StatusToString(s)))
        Next
        ' The trailing space makes the name unknown, and an unknown name reads back as NONE.
        Assert.Equal(VV.StatusEnum.NONE, VV.StringToStatus("Locked "))
    End Sub

    <Fact> Public Sub SplitItemsAndHex()
        ' An index of -1 picks the last item, trimmed of the spaces around the colon; an index
        ' past the end gives an empty string.
        Assert.Equal("c", VV.GetSplitItem("a : b : c", -1))
        Assert.Equal("", VV.GetSplitItem("a:b", 5))
        Assert.Equal("00FF", VV.Base10To16(255, 4))
        ' -1 shows as its low four hex digits; 65536 needs five, and a value that does not fit the
        ' width gives "0".
        Assert.Equal("FFFF", VV.Base10To16(-1, 4))
        Assert.Equal("0", VV.Base10To16(65536, 4))
        Assert.Equal(255.0, VV.Base16To10("&HFF"))
        ' 90061 s = 86400 + 3600 + 60 + 1, which is one day, one hour, one minute and one second.
        Assert.Equal("1d: 1h: 01m: 01s", VV.SecondsToTime(90061))
    End Sub

    <Fact> Public Sub ServiceAndUIDeriveTheSameKeys()
        ' The service and the UI each have their own copy of these routines, and the copies must
        ' agree for either side to read what the other encrypts.
        Assert.Equal(VV.GetEncryptKey("1234ABCD", 40), SolteZo.GetEncryptKey("1234ABCD", 40))
        Assert.Equal(VV.GetUserID("Test User"), SolteZo.GetUserID("Test User"))
        Assert.False(VV.DeconstructKey("ABCD-EFGH-JKLM"))
        Assert.False(SolteZo.DeconstructKey("ABCD-EFGH-JKLM"))
    End Sub
End Class
