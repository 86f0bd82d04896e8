Option Explicit On

''' <summary>
''' Form that runs the license service. It owns the UDP and TCP sockets and a 100 ms timer loop that
''' polls sockets, timeouts and UI command files. Its handlers move keys in the shared pKeys array
''' between AVAILABLE, IN_USE, CHECKED_OUT and LOCKED. Within this class, pKeys and the listener
''' slots are filled from index 1 and index 0 stays empty, so UBound(pKeys) equals the number of
''' keys.
''' </summary>
Public Class FrmMain
    ''' <summary>
    ''' Number of one-second watchdog ticks an IN_USE key lasts without a refresh. tmrWatchDog runs
    ''' every 1000 ms, so a client must send NCP_LICENSE_REFRESH at least once every 60 seconds or
    ''' its key is reset to AVAILABLE.
    ''' </summary>
    Const WatchDogValue As Integer = 60
    ''' <summary>
    ''' Single UDP socket. TmrUpdate_Tick polls it with GetData instead of waiting for events, and
    ''' CreateNewUDPListener disposes and replaces it.
    ''' </summary>
    Private WithEvents mySocketUDP As ucSocketControl
    ''' <summary>
    ''' Slot array of TCP sockets. Slot 1 starts as the main listener, and an accepted connection
    ''' keeps the slot it was accepted on. Each socket's Tag holds its slot index, so the shared
    ''' event handlers can find the socket that raised the event.
    ''' </summary>
    Private mySocketTCP() As ucSocketControl
    ''' <summary>
    ''' Background thread that checks network adapters; the timer loop reacts to the
    ''' NetworkAdaptersChanged flag and rebuilds the listeners.
    ''' </summary>
    Private NetworkAdapterThread As Threading.Thread
    ''' <summary>
    ''' Status text built by UpdateStatusBar. The timer copies it into stMsg only when it differs,
    ''' so the status bar is not repainted every 100 ms.
    ''' </summary>
    Private sBarMessage As String = ""
    Private SavedSplitterPosition As Integer
    ''' <summary>
    ''' Time of the last auto-save. It starts at the default DateTime, so the first timer tick is
    ''' already past AutoSaveInterval and saves at once.
    ''' </summary>
    Private TMRAutoSave As DateTime
    Private TMRListRefresh As DateTime = Now
    Private TMRListenerCheck As DateTime = Now
    Private LastSave As DateTime
    Private TotalConnections As Integer = 0
    ''' <summary>
    ''' Stamped each time a UI command file is found. The UI counts as disconnected once 120 seconds
    ''' pass without a new command.
    ''' </summary>
    Private TMRLastUICommand As DateTime
    ''' <summary>
    ''' Stamped when a UDP message arrives or the UDP socket is rebuilt. After 300 silent seconds
    ''' the timer recreates the UDP listener.
    ''' </summary>
    Private TMRLastUDPActivity As DateTime = Now
    ''' <summary>
    ''' Stamped by every TCP event and by CreateNewTCPListener. After 120 silent seconds the timer
    ''' rebuilds the TCP listeners.
    ''' </summary>
    Private TMRLastTCPActivity As DateTime = Now
    ''' <summary>
    ''' Left at the default DateTime, so the first purge tick after startup is on a different day
    ''' and cleans the log folder.
    ''' </summary>
    Private TMRLastFolderCleanup As DateTime
    ''' <summary>
    ''' True while HandleUDPCommand_HOSTNAME repeats its reply. Accepting a TCP connection sets it
    ''' to False, which ends the reply loop early.
    ''' </summary>
    Private UDPReplying As Boolean
    ''' <summary>
    ''' Parallel 1-based arrays that share an index: serial numbers that sent a refresh, and
    ''' stopwatches timing how long since each one's last refresh.
    ''' </summary>
    Private strPingList() As String
    Private swPingList() As Stopwatch

    Private Sub FrmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' Check allow multiple instances
            Dim procAppName As String = Process.GetCurrentProcess.ProcessName
            ' GetProcessesByName includes this process. An upper bound above 0 means at least two
            ' processes with this name exist, so this one ends before touching any files or ports.
            Dim intProcessCount As Integer = UBound(Process.GetProcessesByName(procAppName))
            If intProcessCount > 0 Then End

            mySplitterPosition = mySplitterPosition
            SavedSplitterPosition = mySplitterPosition

            RestoreFormPosition(Me)
            ' The install, service and logging folders must exist before the log, license and
            ' command files inside them are written.
            MakeFolder(strInstallPath)
            MakeFolder(strServicePath)
            MakeFolder(strLoggingPath)

            ' Delete old command files
            MyFileDelete(UICMDFile)
            ' Command, reply and update files left from an earlier run are removed, so an old
            ' command is not replayed and the UI does not read a stale reply.
            MyFileDelete(UIReplyFile)
            MyFileDelete(UIUpdateFile)

            Me.Text = My.Application.Info.Description & " " & MyAppVersion

            AllowLicenseCheckout = AllowLicenseCheckout
            ListenerIPAddress = ListenerIPAddress
            ListenerPortNumber = ListenerPortNumber

            AddToLog(StrDup(MsgWidth, "*"))
            AddToLog(CenterString("  EvnoLio network license manager service is starting  ", MsgWidth, "*"))
            AddToLog(CenterString("  EvnoLio LORVIRA Service " & MyAppVersion & "  ", MsgWidth, "*"))
            AddToLog(StrDup(MsgWidth, "*"))
            If IO.File.Exists(logFilePath) = False Then IO.File.WriteAllText(logFilePath, Now() & " -- Log file created" & vbNewLine)
            AddToLog("TCP port number is set to:  " & ListenerPortNumber)
            If AllowLicenseCheckout = True Then
                AddToLog("License checkout is allowed...")
            Else
                AddToLog("License checkout is not allowed...")
            End If

            ' Start checking network adapters
            ShowNetworkAdapterSummary()
            NetworkAdapterThread = New Threading.Thread(AddressOf CheckForAdapterChanges_Thread)
            ' A background thread does not keep the process alive after the form closes.
            NetworkAdapterThread.IsBackground = True
            NetworkAdapterThread.Start()

            ' Keys are loaded before any listener starts, so the first client request sees the
            ' full key list.
            LoadLicenseFile()
            UpdateStatusBar()

            ' Setup a listener to handle UDP commands (ip port, message port)
            mySocketUDP = New ucSocketControl()
            mySocketUDP.Protocol = ucSocketControl.ProtocolEnum.UDP
            ' The UDP socket listens on the broadcast address with the TCP port plus 2 and plus 1.
            ' For example, TCP port 5000 gives 5002 and 5001.
            mySocketUDP.Listen(BroadcastIPAddress, ListenerPortNumber + 2, ListenerPortNumber + 1)

        Catch ex As Exception
            AddToLog("Error on startup!  " & vbNewLine & ex.ToString())
        End Try

        Try
            ' Setup a listener to handle TCP commands
            ShutdownListeners()
            CreateNewTCPListener(1)
            AddToLog("Started main TCP listener at:  """ & ListenerIPAddress & ":" & ListenerPortNumber & """")
        Catch ex As Exception
            AddToLog("Could not start the main TCP listener, the address is already in use.")
        End Try

        Try
            ' Done with initiation, enable timer to process events
            TimerEnable(tmrUpdate, 100)
            TimerEnable(tmrWatchDog, 1000)
            TimerEnable(tmrDataPurgeCheck, 15000)

            UIConnected = False
            lblUIConnected.Text = "UI Not Connected"
            lblUIConnected.BackColor = Color.LightGray
            lblUIConnected.ForeColor = Color.White

            lblHostName.Text = ListenerAdapterDescription & " : " & ListenerIPAddress & " : " & ListenerPortNumber
            UpdateStatusBar()
        Catch ex As Exception
            AddToLog("Error on startup!  " & vbNewLine & ex.ToString())
        End Try

        ' The watcher is enabled after the timers. It first processes any command file already in
        ' the service folder.
        UICommandFileWatcherEnable(True)
        ' The saved splitter position is applied last. SplitterMoved ignores moves while the form
        ' is hidden, so layout changes during startup do not overwrite it.
        SplitContainer1.SplitterDistance = SavedSplitterPosition

        AddToLog(StrDup(MsgWidth, "*"))
        AddToLog(CenterString("  Startup completed  ", MsgWidth, "*"))
        AddToLog(StrDup(MsgWidth, "*"))
    End Sub

    Private Sub FrmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        AppClosing = True
        SaveFormPosition(Me)

        ' Stopping the watchdog first means no key expires between this point and the save, so the
        ' file holds the statuses as they were at closing.
        tmrWatchDog.Enabled = False

        SaveLicenseFile()

        AddToLog(StrDup(MsgWidth, "*"))
        AddToLog(CenterString("  EvnoLio network license manager service is closing  ", MsgWidth, "*"))
        AddToLog(StrDup(MsgWidth, "*"))
    End Sub

    Private Sub FrmMain_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        With SplitContainer1
            ' Fixed margins keep the split container inside the form border and above the status
            ' bar.
            .Width = Me.Width - 30
            .Height = Me.Height - .Top - sBar.Height - 45
        End With

        lblHostName.Width = Me.Width - lblHostName.Left - 23
    End Sub

    Private Sub SplitContainer1_SplitterMoved(sender As Object, e As SplitterEventArgs) Handles SplitContainer1.SplitterMoved
        ' Moves made while the form is hidden come from layout during startup, not the user, so
        ' they are not stored.
        If Me.Visible = False Then Exit Sub
        mySplitterPosition = SplitContainer1.SplitterDistance
    End Sub

    Private Sub TmrUpdate_Tick(sender As Object, e As EventArgs) Handles tmrUpdate.Tick
        ' The timer is off for the whole tick and turned back on at the end. A slow pass, such as
        ' the up-to-four-second UDP reply loop, therefore does not overlap the next tick.
        tmrUpdate.Enabled = False

        ' Log lines queued by AddToLog are written into the lbMsg list box here on the UI thread.
        FlushLogMessageQueue(lbMsg)

        ' Check for UI timeout
        If UIConnected = True Then
            ' The UI is marked disconnected 120 seconds after its last command file. The next
            ' NCP_GET_LICFILE marks it connected again.
            If DateDiff(DateInterval.Second, TMRLastUICommand, Now) >= 120 Then
                AddToLog("The UI connection timed out, disconnecting ...")
                UIConnected = False
                lblUIConnected.Text = "UI Not Connected"
                lblUIConnected.BackColor = Color.LightGray
                lblUIConnected.ForeColor = Color.White
            End If
        End If

        ' A full save happens every AutoSaveInterval seconds, in addition to the saves that
        ' individual commands make.
        If DateDiff(DateInterval.Second, TMRAutoSave, Now) < AutoSaveInterval Then
            ' Don't save anything yet...
        Else
            SaveLicenseFile()
            TMRAutoSave = Now()
        End If

        ' Save the active network adapter in the license file for reference, also restart the listeners
        If NetworkAdaptersChanged = True Then
            ' After an adapter change, all TCP slots are closed, slot 1 listens again and the UDP
            ' socket is rebuilt. The flag is cleared only after this is done.
            ShutdownListeners()
            CreateNewTCPListener(1)
            CreateNewUDPListener()
            NetworkAdaptersChanged = False
        End If

        ' Check for new UDP messages
        Dim strUDPMsg As String
        Dim strProcessedUDPMsg As String
        ' A missing UDP socket is recreated before polling. GetData returns an empty string when
        ' nothing has arrived.
        If IsNothing(mySocketUDP) Then CreateNewUDPListener()
        strUDPMsg = mySocketUDP.GetData()
        If strUDPMsg <> "" Then
            AddToLog("UDP DataArrival (" & strUDPMsg.Length & " bytes)  " & strUDPMsg)
            TMRLastUDPActivity = Now
            ' The message is upper-cased so the match ignores case. Only the hostname query gets a
            ' reply; every other UDP message is logged and dropped.
            strProcessedUDPMsg = strUDPMsg.ToUpper()
            Select Case strProcessedUDPMsg
                Case "NCP_GET_SERVER_HOSTNAME"
                    HandleUDPCommand_HOSTNAME()

                Case Else

            End Select
            ' Cleared once the message is handled, whether or not the reply loop saw a connection.
            UDPReplying = False
        End If

        ' Listener health is checked at most every 2 seconds, not every 100 ms tick.
        If DateDiff(DateInterval.Second, TMRListenerCheck, Now) < 2 Then
            ' Don't check yet...
        Else
            Dim lTCPActivity As Long = DateDiff(DateInterval.Second, TMRLastTCPActivity, Now)
            Dim lUDPActivity As Long = DateDiff(DateInterval.Second, TMRLastUDPActivity, Now)
            ' Make sure the TCP listener(s) are running
            If IsNothing(mySocketTCP) Then CreateNewTCPListener(1)

            ' Check for TCP timeout
            If lTCPActivity >= 120 Then
                ShutdownListeners()
                CreateNewTCPListener(1)
                TMRLastTCPActivity = Now
            End If

            ' Check for UDP timeout
            If lUDPActivity >= 300 Then
                ' No activity for 5 minutes, re-create the listener
                CreateNewUDPListener()
                TMRLastUDPActivity = Now
            End If

            TMRListenerCheck = Now
        End If

        ' Refresh active license list
        If DateDiff(DateInterval.Second, TMRListRefresh, Now) < 1 Then
            ' Don't check yet...
        Else
            UpdateActiveLicenses()
            TMRListRefresh = Now

        End If

        If stMsg.Text <> sBarMessage Then
            stMsg.Text = sBarMessage
            sBar.Refresh()
        End If

        ' Check for UI command files
        If UIWatchEventTriggered = True Then
            ProcessUICommandFiles()
        End If

        tmrUpdate.Enabled = True
    End Sub

    ''' <summary>
    ''' Sends "HOSTNAME: " and the listener IP up to four times, one second apart. The loop stops
    ''' early only if UDPReplying turns False during Dwell, which happens when a TCP connection is
    ''' accepted. If all four sends go by without a connection, the TCP listeners are rebuilt.
    ''' </summary>
    Private Sub HandleUDPCommand_HOSTNAME()
        Dim intCount As Integer
        Dim strReply As String

        UDPReplying = True
        strReply = "HOSTNAME: " & ListenerIPAddress

        For intCount = 1 To 4
            AddToLog("Sending reply:  " & strReply)
            mySocketUDP.SendData(strReply)
            If UDPReplying = False Then Exit For
            Dwell(1000)
        Next

        If UDPReplying = True Then
            ' Never got a reply, reset the listeners...
            ShutdownListeners()
            CreateNewTCPListener(1)
        End If
    End Sub

    Private Sub TmrDataPurgeCheck_Tick(sender As Object, e As EventArgs) Handles tmrDataPurgeCheck.Tick
        ' The check runs every 15 seconds, but the stamp is refreshed on every tick. Cleanup
        ' therefore runs on the first tick after startup and the first tick after each midnight.
        If SameDay(TMRLastFolderCleanup, Now) = False Then
            Dim intFilesRemoved As Integer = CleanupFolder(strLoggingPath, "valsavan*.txt", 10)
            AddToLog("Cleaning up the log folder, " & intFilesRemoved & " files were removed ...")
        End If

        TMRLastFolderCleanup = Now
    End Sub

    ''' <summary>
    ''' Rebuilds pKeys from the encrypted license file. Each record is five tab-separated fields:
    ''' key name, key code, status, "client:ip" and status date. Only records whose key code passes
    ''' DeconstructKey are kept. Dropped records are not written back on the next save.
    ''' </summary>
    Private Sub LoadLicenseFile()
        Dim aryCount As Integer

        ' Any keys already in memory are discarded and only the empty slot 0 remains.
        ReDim pKeys(0)

        If IO.File.Exists(licenseFilePath) = True Then
            Dim keyString As String = DecryptLicenseFile(licenseFilePath)
            Dim keyParts() As String = Split(keyString, vbTab, -1, CompareMethod.Text)

            ' Fewer than two elements means the file holds no records, and pKeys stays empty.
            If UBound(keyParts) < 1 Then
                ' No data found...
            Else
                ' Example with one key: "N\tC\tS\tCL\tD\t\t" splits into elements 0 to 6. UBound
                ' is 6, cnt runs only as 0, and since 6 is not below 5 the record is read. The
                ' extra trailing tab that SaveLicenseFile writes provides that spare element.
                For cnt As Integer = LBound(keyParts) To UBound(keyParts) - 1 Step 5
                    ' A record is read only if at least one element follows its five fields. A
                    ' truncated final record is skipped.
                    If UBound(keyParts) < cnt + 5 Then
                        ' This one is damaged
                    Else
                        ' Keys that fail DeconstructKey are skipped silently, so they are missing
                        ' from memory and from the next save.
                        Dim validKey As Boolean = DeconstructKey(keyParts(cnt + 1))
                        If validKey = True Then
                            ' Add this one to our array
                            aryCount = UBound(pKeys) + 1
                            ' The array grows by one for each valid key, so aryCount ends as the
                            ' number of keys loaded.
                            ReDim Preserve pKeys(aryCount)
                            With pKeys(aryCount)
                                .KeyName = keyParts(cnt)
                                .KeyCode = keyParts(cnt + 1)

                                ' Calculate product values from keycode
                                .KeySerial = GenerateSerial()
                                .Product = GenerateProductDescription()
                                .ProductCode = PCode
                                .MajorVer = MajorVer
                                .MinorVer = MinorVer

                                ' If the key is in use it will be reset if the watchdog expires
                                .WatchDog = 0

                                ' Set the current status
                                If IsNumeric(keyParts(cnt + 2)) = True Then
                                    ' Convert the old numeric status to an enumeration
                                    Select Case keyParts(cnt + 2)
                                        Case "0"
                                            .Status = StatusEnum.AVAILABLE
                                        Case "1"
                                            .WatchDog = WatchDogValue
                                            .Status = StatusEnum.IN_USE
                                        Case "2"
                                            .Status = StatusEnum.CHECKED_OUT
                                        Case "3"
                                            .Status = StatusEnum.LOCKED
                                    End Select
                                Else
                                    ' New style string based value
                                    .Status = CType([Enum].Parse(GetType(StatusEnum), keyParts(cnt + 2)), StatusEnum)
                                End If

                                ' Get the client name and address
                                .ClientName = GetSplitItem(keyParts(cnt + 3), 0)
                                .ClientIP = GetSplitItem(keyParts(cnt + 3), 1)

                                ' The status date is kept as text. Elapsed times are later
                                ' computed from it with CDate.
                                .StatusDate = keyParts(cnt + 4)
                                .UseCount = 0
                            End With
                        End If
                    End If
                Next
            End If

            ' aryCount is only set when a key is added, so it stays 0 when every record was
            ' skipped or the file was empty.
            If aryCount = 0 Then
                AddToLog("The keyfile has been loaded:  there are no keys in the keyfile...")
            ElseIf aryCount = 1 Then
                AddToLog("The keyfile has been loaded:  there is 1 key in the keyfile...")
            Else
                AddToLog("The keyfile has been loaded:  there are " & aryCount & " keys in the keyfile...")
            End If
        Else
            AddToLog("No keyfile was found!")
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the list view from pKeys, showing only IN_USE and CHECKED_OUT keys with their
    ''' current watchdog count. A row is highlighted when its serial refreshed recently, and a
    ''' warning is logged for each in-use key close to expiry.
    ''' </summary>
    Private Sub UpdateActiveLicenses()
        Dim lvItem As ListViewItem
        Dim intCnt As Integer

        ' Refresh active user list
        lvKeys.Items.Clear()
        For cnt As Integer = 1 To UBound(pKeys)
            With pKeys(cnt)
                If .Status = StatusEnum.IN_USE Or .Status = StatusEnum.CHECKED_OUT Then
                    lvItem = New ListViewItem
                    lvItem.Text = pKeys(cnt).KeyName
                    lvItem.SubItems.Add(.Product)
                    lvItem.SubItems.Add(.KeySerial)
                    lvItem.SubItems.Add(StatusToString(.Status))
                    lvItem.SubItems.Add(.ClientName)
                    lvItem.SubItems.Add(.WatchDog)

                    ' If the serial number is in the strPingList array and the returntime is less than 2 seconds then set the background color to yellow
                    If IsNothing(strPingList) = False Then
                        ' The row is yellow when the last refresh for this serial was 2000 ms ago
                        ' or less. For example, a refresh 1.5 s ago shows yellow and one 2.5 s ago
                        ' shows white.
                        For intCnt = 1 To UBound(strPingList)
                            If strPingList(intCnt) = .KeySerial Then
                                If swPingList(intCnt).ElapsedMilliseconds > 2000 Then
                                    lvItem.BackColor = Color.White
                                Else
                                    lvItem.BackColor = Color.Yellow
                                End If
                            End If
                        Next
                    End If

                    lvKeys.Items.Add(lvItem)
                End If
                If .Status = StatusEnum.IN_USE Then
                    ' This runs about once a second, so an in-use key that stops refreshing logs a
                    ' warning on each refresh from watchdog 10 down to expiry.
                    If .WatchDog <= 10 Then AddToLog("Watchdog warning for serial number " & .KeySerial)
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Builds the count summary, for example "3 Licenses,  1 In Use,  0 Checked Out,  0 Locked,  2
    ''' Available", and logs it only when it changed. It stores the text for the timer to show. On
    ''' error it logs and returns Nothing.
    ''' </summary>
    Private Function UpdateStatusBar() As String
        On Error GoTo ErrorHandler
        Dim strMsg As String

        ' UBound(pKeys) is the key count because slot 0 is never used.
        strMsg = UBound(pKeys)
        strMsg = strMsg & " Licenses,  "
        strMsg = strMsg & StatusCount(StatusEnum.IN_USE)
        strMsg = strMsg & " In Use,  "
        strMsg = strMsg & StatusCount(StatusEnum.CHECKED_OUT)
        strMsg = strMsg & " Checked Out,  "
        strMsg = strMsg & StatusCount(StatusEnum.LOCKED)
        strMsg = strMsg & " Locked,  "
        strMsg = strMsg & StatusCount(StatusEnum.AVAILABLE)
        strMsg = strMsg & " Available"
        If strMsg <> sBarMessage Then
            AddToLog(strMsg)
        End If
        sBarMessage = strMsg

        Return strMsg
ErrorHandler:
        Dim sDetail As String
        sDetail = "Error in frmMain::UpdateStatusBar!  " & Err.Number & ", " & Err.Description
        AddToLog(sDetail)
    End Function

    ''' <summary>
    ''' Counts keys in slots 1 to UBound with the given status. On error it logs and returns 0, the
    ''' default Integer.
    ''' </summary>
    Private Function StatusCount(Status As StatusEnum) As Integer
        On Error GoTo ErrorHandler
        Dim counter As Integer = 0

        For cnt = 1 To UBound(pKeys)
            If pKeys(cnt).Status = Status Then counter += 1
        Next

        Return counter
ErrorHandler:
        Dim sDetail As String
        sDetail = "Error in frmMain::StatusCount!  " & Err.Number & ", " & Err.Description
        AddToLog(sDetail)
    End Function

    ''' <summary>
    ''' Removes one key by shifting later entries down one slot and shrinking the array. For
    ''' example, removing index 1 of 3 copies 2 to 1 and 3 to 2, then resizes to 2. An index above
    ''' the count does nothing.
    ''' </summary>
    Private Sub RemoveLicenseFromArray(Index As Integer)
        Dim aryCount As Integer
        Dim cnt As Integer

        ' Remove a key from the array of keys
        aryCount = UBound(pKeys)
        If Index > aryCount Then Exit Sub

        If Index = aryCount Then
            ' With no keys, index 0 equals the count and the array is left as just slot 0.
            If aryCount > 0 Then ReDim Preserve pKeys(aryCount - 1)
        Else
            For cnt = Index To UBound(pKeys) - 1
                pKeys(cnt) = pKeys(cnt + 1)
            Next
            ReDim Preserve pKeys(aryCount - 1)
        End If
    End Sub

    ''' <summary>
    ''' Writes every key as five tab-separated fields (name, code, status name, "client:ip" or
    ''' empty, status date) and encrypts the whole string into the license file. This is the format
    ''' LoadLicenseFile reads.
    ''' </summary>
    Public Sub SaveLicenseFile()
        ' Save license data to file...
        Dim cnt As Integer
        Dim keyString As String = ""

        For cnt = 1 To UBound(pKeys)
            With pKeys(cnt)
                keyString = keyString & .KeyName & vbTab
                keyString = keyString & .KeyCode & vbTab
                ' The status is written as its enum name, for example "IN_USE", which
                ' LoadLicenseFile turns back with Enum.Parse.
                keyString = keyString & .Status.ToString() & vbTab
                ' Add the other data
                If .ClientName <> "" Or .ClientIP <> "" Then keyString = keyString & .ClientName & ":" & .ClientIP & vbTab Else keyString = keyString & vbTab
                keyString = keyString & .StatusDate & vbTab
            End With
        Next

        ' The extra tab gives LoadLicenseFile the spare element its bounds check needs after the
        ' last record.
        keyString = keyString & vbTab

        EncryptLicenseFile(licenseFilePath, keyString)
        AddToLog("Saved license file")
        LastSave = Now()
    End Sub

    ''' <summary>
    ''' Returns the first slot, in array order, that matches the product code and both version
    ''' numbers and is either IN_USE by the same client name (ignoring case) or AVAILABLE. Returns 0
    ''' when none fits. A client that already holds a matching key gets that key again only if it
    ''' comes before any available one.
    ''' </summary>
    Private Function GetAvailableKey(reqPCode As Integer, reqMajorVer As Integer, reqMinorVer As Integer, sClientName As String) As Integer
        Dim cnt As Integer

        ' Check active users for a second license within the same client/IP pairing
        For cnt = 1 To UBound(pKeys)
            With pKeys(cnt)
                If .Status = StatusEnum.IN_USE Then
                    If .ClientName.ToUpper = sClientName.ToUpper Then
                        If .ProductCode = reqPCode And .MajorVer = reqMajorVer And .MinorVer = reqMinorVer Then
                            Return cnt
                        End If
                    End If
                Else
                    ' Check available user licenses for available versions
                    If .Status = StatusEnum.AVAILABLE Then
                        If .ProductCode = reqPCode And .MajorVer = reqMajorVer And .MinorVer = reqMinorVer Then
                            Return cnt
                        End If
                    End If
                End If
            End With
        Next

        Return 0
    End Function

    ''' <summary>
    ''' Finds a key by serial number, ignoring case. Returns its slot, or 0 when no key has that
    ''' serial.
    ''' </summary>
    Private Function GetArrayIndex(reqSerial As String) As Integer
        ' Convert a serial number to an array index
        Dim strSerial As String = reqSerial.ToUpper()
        Dim cnt As Integer

        For cnt = 1 To UBound(pKeys)
            If UCase(pKeys(cnt).KeySerial) = strSerial Then
                Return cnt
            End If
        Next

        Return 0
    End Function

    ''' <summary>
    ''' Reads the license file and XORs each character with a repeating 512-character key to recover
    ''' the text. The key comes from GetEncryptKey with a seed that includes the volume serial
    ''' number, so reading the file depends on the volume serial at the time it was written. On
    ''' error it logs and returns Nothing.
    ''' </summary>
    Private Function DecryptLicenseFile(fPath As String) As String
        ' Decrypt the license file after reading it
        On Error GoTo ErrorHandler

        Dim intChar As Integer
        Dim intCharCount As Integer
        Dim fData As String
        Dim fReturn As String
        Dim strKey As String

        intCharCount = 1
        fReturn = ""

        strKey = GetEncryptKey("SolteZo" & GetVolumeSN() & "EvnoLio Software LLC", 512)
        fData = IO.File.ReadAllText(fPath)

        For intChar = 1 To Len(fData)
            ' XOR reverses itself. For example, 'A' (65) XOR a key character of code 7 gives 70,
            ' and 70 XOR 7 gives 65 again. This is why EncryptLicenseFile can use the same loop to
            ' encrypt.
            fReturn = fReturn & Chr(Asc(Mid(fData, intChar, 1)) Xor Asc(Mid(strKey, intCharCount, 1)))

            intCharCount = intCharCount + 1
            ' The key position wraps to 1 after the last key character, so text longer than the
            ' key reuses it from the start.
            If intCharCount > Len(strKey) Then intCharCount = 1
        Next

        If Len(strKey) > 0 Then
            strKey = Space(Len(strKey))
            strKey = ""
        End If

        Return fReturn
ErrorHandler:
        Dim sDetail As String
        sDetail = "Error in frmMain::DecryptLicenseFile!  " & Err.Number & ", " & Err.Description
        AddToLog(sDetail)
    End Function

    ''' <summary>
    ''' Mirror of DecryptLicenseFile: each character is XORed with the repeating key built from the
    ''' same seed, and the result replaces the license file. Errors are logged and the file may be
    ''' left unwritten.
    ''' </summary>
    Private Sub EncryptLicenseFile(fPath As String, fFile As String)
        ' Encrypt the license file before saving it
        On Error GoTo ErrorHandler

        Dim sKey As String
        Dim fEnc As String = ""
        Dim intChar As Integer
        Dim charCount As Integer = 1

        sKey = GetEncryptKey("SolteZo" & GetVolumeSN() & "EvnoLio Software LLC", 512)

        For intChar = 1 To Len(fFile)
            ' Mid without a length returns the rest of the key, and Asc uses only its first
            ' character, so this matches the single-character Mid used when decrypting.
            fEnc = fEnc & Chr(Asc(Mid(fFile, intChar, 1)) Xor Asc(Mid(sKey, charCount)))
            charCount = charCount + 1

            If charCount > Len(sKey) Then charCount = 1
        Next

        IO.File.WriteAllText(fPath, fEnc)

        If Len(sKey) > 0 Then
            sKey = Space(Len(sKey))
            sKey = ""
        End If
        Exit Sub
ErrorHandler:
        Dim sDetail As String
        sDetail = "Error in frmMain::EncryptLicenseFile!  " & Err.Number & ", " & Err.Description
        AddToLog(sDetail)
    End Sub

    ''' <summary>
    ''' XORs the key text plus user name with a key from GetEncryptKey(SeedVal), the same length as
    ''' the text. Each byte is written as two lowercase hex digits with spaces between, so n
    ''' characters give 3n-1 output characters. For example, 'A' (65) XOR 3 gives 66, written "42".
    ''' </summary>
    Private Function EncryptLicense(UserKey As String, UserName As String, SeedVal As String) As String
        ' Encrypts a product key using a user name to ensure usage is only with that user.
        Dim result As String = ""
        Dim intCharCount As Integer = 1
        Dim strKey As String
        Dim strKeyFile As String

        strKeyFile = UserKey & UserName
        strKey = GetEncryptKey(SeedVal, Len(strKeyFile))

        For intChar = 1 To Len(strKeyFile)
            Dim strHex As String = Hex(Asc(Mid(strKeyFile, intChar, 1)) Xor Asc(Mid(strKey, intCharCount, 1)))

            ' Single hex digits get a leading zero so every byte takes exactly two characters,
            ' which DecryptLicense relies on.
            If Len(strHex) = 1 Then strHex = "0" & strHex
            result = result & LCase(strHex)
            ' No space follows the last byte.
            If intChar < Len(strKeyFile) Then result = result & " "

            intCharCount = intCharCount + 1
            If intCharCount > 512 Then intCharCount = 1
        Next

        Return result
    End Function

    ''' <summary>
    ''' Inverse of EncryptLicense: reads the space-separated hex pairs, XORs each with the key from
    ''' GetEncryptKey(strSeed) and returns the resulting text. On error it logs and returns Nothing.
    ''' </summary>
    Private Function DecryptLicense(strKeyFile As String, strSeed As String) As String
        ' Decrypts a product key using a user name to ensure usage is restricted to the original client.
        On Error GoTo ErrorHandler

        Dim result As String = ""
        Dim intResult As Integer
        Dim strKey As String
        Dim intCharCount As Integer
        Dim tLen As Integer
        Dim cnt As Integer

        intCharCount = 1

        strKey = GetEncryptKey(strSeed, Len(strKeyFile))
        ' The byte count is recovered from the 3n-1 length. For example, "4a 0f" has length 5, and
        ' (5+1)/3 gives 2 bytes.
        tLen = (Len(strKeyFile) + 1) / 3

        cnt = 1
        Do Until cnt > tLen
            ' Byte cnt starts at position 3cnt-2, so cnt 1 reads positions 1-2 and cnt 2 reads
            ' positions 4-5, skipping the spaces.
            intResult = Base16To10(UCase(Mid(strKeyFile, ((cnt * 3) - 2), 2)))
            result = result & Chr(intResult Xor Asc(Mid(strKey, intCharCount, 1)))

            cnt = cnt + 1

            intCharCount = intCharCount + 1
            If intCharCount > 512 Then intCharCount = 1
        Loop

        Return result
ErrorHandler:
        Dim sDetail As String
        sDetail = "Error in frmMain::DecryptLicense!  " & Err.Number & ", " & Err.Description
        AddToLog(sDetail)

    End Function

    ''' <summary>
    ''' Adds a key to pKeys. Returns 0 when added, 1 when a key with the same code already exists,
    ''' and 2 for a blank name or key, a key that fails DeconstructKey, a user ID that does not
    ''' match the name, or a product code or type out of range.
    ''' </summary>
    Private Function AddLicense(strUserName As String, strUserKey As String, Optional newStatus As StatusEnum = StatusEnum.AVAILABLE, Optional newClient As String = "", Optional newStatusDate As String = "") As Integer
        Dim intUserID As Integer
        Dim strKey As String
        Dim cnt As Integer

        If Trim(strUserName) = "" Then Return 2
        If Trim(strUserKey) = "" Then Return 2

        ' Add a product license to the array
        intUserID = GetUserID(strUserName)
        strKey = StripKey(strUserKey)
        ' The status date defaults to the current time, kept as text like the other dates.
        If newStatusDate = "" Then newStatusDate = Now

        ' Duplicates are found by exact key code, after StripKey has normalised the input.
        For cnt = 1 To UBound(pKeys)
            If pKeys(cnt).KeyCode = strKey Then
                Return 1
            End If
        Next

        If DeconstructKey(strKey) = True And UserID = intUserID Then
            ' Validate settings
            If PCode >= 1 And PCode <= 9 And PType > 0 And PType < 3 Then
                ' Add a product to the EvnoLio object
                ReDim Preserve pKeys(UBound(pKeys) + 1)

                ' The new key goes in the new last slot. Serial, description and version come from
                ' the DeconstructKey call just above.
                With pKeys(UBound(pKeys))
                    .KeyCode = strKey
                    .KeyName = strUserName
                    .KeySerial = GenerateSerial()
                    .Product = GenerateProductDescription()

                    .ProductCode = PCode
                    .MajorVer = MajorVer
                    .MinorVer = MinorVer

                    .Status = newStatus
                    .StatusDate = newStatusDate

                    .ClientName = GetSplitItem(newClient, 0)
                    .ClientIP = GetSplitItem(newClient, 1)

                    .UseCount = 0
                End With
            Else
                Return 2
            End If
        Else
            Return 2
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Counts down every IN_USE key once a second. When a key reaches 0 it is returned to AVAILABLE
    ''' and its client and use count are cleared. Keys in any other status are not touched, so
    ''' checked-out and locked keys never expire.
    ''' </summary>
    Private Sub TmrWatchDog_Tick(sender As Object, e As EventArgs) Handles tmrWatchDog.Tick
        For cnt = 1 To UBound(pKeys)
            If pKeys(cnt).Status = StatusEnum.IN_USE Then
                pKeys(cnt).WatchDog -= 1
                If pKeys(cnt).WatchDog <= 0 Then
                    pKeys(cnt).Status = StatusEnum.AVAILABLE
                    pKeys(cnt).ClientName = ""
                    pKeys(cnt).ClientIP = ""
                    pKeys(cnt).WatchDog = 0
                    pKeys(cnt).UseCount = 0
                    AddToLog("Watchdog timer expired on license " & pKeys(cnt).KeySerial & ", license has been reset")
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Answers the UI's request for the full key list. It writes the volume serial followed by the
    ''' encrypted text to the reply file and marks the UI as connected.
    ''' </summary>
    Private Sub CMD_Get_License_File()
        ' The UI has requested the latest version of the license file
        Dim cnt As Integer
        Dim keyString As String = ""
        Dim encResult As String
        Dim encKey As String

        On Error GoTo ErrorHandler

        If UIConnected = False Then AddToLog("The UI is connecting...")
        ' Combine all the data into a string
        keyString = keyString & UBound(pKeys) & vbTab

        For cnt = 1 To UBound(pKeys)
            With pKeys(cnt)
                keyString = keyString & .KeyName & vbTab
                keyString = keyString & .KeyCode & vbTab
                keyString = keyString & .Status.ToString() & vbTab
                ' Add the other data
                If .ClientName <> "" Or .ClientIP <> "" Then keyString = keyString & .ClientName & ":" & .ClientIP & vbTab Else keyString = keyString & vbTab
                keyString = keyString & .WatchDog & vbTab
                keyString = keyString & .StatusDate & vbTab
            End With
        Next

        keyString = keyString & vbTab

        encKey = GetVolumeSN()
        If Len(encKey) < 8 Then
            ' The key is left-padded with zeros to 8 characters, for example "1A2B" becomes
            ' "00001A2B", so the UI can take the first 8 characters of the reply as the key.
            encKey = StrDup(8 - Len(encKey), "0") & encKey
        End If

        ' Encrypt the content using the volume serial number as the password
        encResult = EncryptLicense(keyString, "", encKey)

        ' Add the unencrypted password to the front of the encrypted result so the UI doesn't have to guess at it
        MyFileDelete(UICMDFile)
        ' The command file is removed before the reply is written. ProcessUICommandFiles deletes
        ' it again afterwards, which does no harm.
        IO.File.WriteAllText(UIReplyFile, encKey & encResult)

        If UIConnected = False Then AddToLog("The UI is connected...")

        UIConnected = True
        lblUIConnected.Text = "UI Connected"
        lblUIConnected.BackColor = Color.LimeGreen
        lblUIConnected.ForeColor = Color.White
        Exit Sub
ErrorHandler:
        Dim sDetail As String
        sDetail = "Error in frmMain::CMD_Get_License_File - " & Err.Number & ", " & Err.Description
        AddToLog(sDetail)
    End Sub

    ''' <summary>
    ''' Writes one key's new status to the update file so a connected UI can refresh that row.
    ''' Nothing is written when no UI is connected.
    ''' </summary>
    Private Sub UpdateUI(aryIndex As Integer)
        On Error GoTo ErrorHandler

        If UIConnected = False Then Exit Sub

        Dim encCMD As String
        Dim encResult As String
        Dim keyString As String
        Dim encKey As String

        ' Tell the UI that something changed
        With pKeys(aryIndex)
            ' Four fields are sent: serial, status name, "client:ip" or empty, and status date.
            keyString = .KeySerial & vbTab
            keyString = keyString & .Status.ToString() & vbTab
            ' Add the other data
            If .ClientName <> "" Or .ClientIP <> "" Then keyString = keyString & .ClientName & ":" & .ClientIP & vbTab Else keyString = keyString & vbTab
            keyString = keyString & .StatusDate & vbTab
        End With

        encKey = GetVolumeSN()

        ' Encrypt the content using the volume serial number as the password
        encResult = EncryptLicense(keyString, "", encKey)

        ' Only the serial number is left unencrypted 
        encCMD = "UPDATE_STATUS: "
        encCMD = encCMD & encKey.ToUpper & " "
        encCMD = encCMD & encResult.ToUpper

        IO.File.WriteAllText(UIUpdateFile, encCMD)
        Exit Sub
ErrorHandler:
        Dim sDetail As String
        sDetail = "Error in frmMain::UpdateUI - " & Err.Number & ", " & Err.Description
        AddToLog(sDetail)
    End Sub

    ''' <summary>
    ''' Handles a client's license request. The fields after the command are the product/version
    ''' code, a version string used as the encryption seed, the user name and the IP address. The
    ''' reply is either "NO_LICENSE" or the formatted key encrypted for the key's owner name. A
    ''' granted key is marked IN_USE with a full watchdog.
    ''' </summary>
    Private Sub CMD_License_Request(Index As Integer, strMsg As String)
        On Error GoTo ErrorHandler

        Dim arrayIndex As Integer
        Dim strVersion As String
        Dim strKeyName As String
        Dim strUserKey As String
        Dim strUserName As String
        Dim strIPAddress As String
        Dim result As String

        ' Request to use a license from a network client
        Dim strRequest As String = GetSplitItem(strMsg, 1)

        ' The format of the request string should be:
        '       PCode & MajorVer & MinorVer
        Dim intPCode As Integer = Val(strRequest.Substring(0, 2))
        Dim intMajorVer As Integer = Val(Mid(strRequest, 3, 2))
        Dim intMinorVer As Integer = Val(Mid(strRequest, 5))

        strVersion = GetSplitItem(strMsg, 2)
        ' A request without a version string gets no reply. DataArrival then disposes the
        ' connection.
        If strVersion = "" Then
            ' Ignore old net requests for now, just don't respond
            Exit Sub
        End If

        strUserName = GetSplitItem(strMsg, 3)
        strIPAddress = GetSplitItem(strMsg, 4)

        ' The whole message was upper-cased by DataArrival, so user names are upper case here and
        ' in ClientName.
        arrayIndex = GetAvailableKey(intPCode, intMajorVer, intMinorVer, strUserName)

        If arrayIndex = 0 Then
            ' No keys available, communicate this back to the program
            mySocketTCP(Index).SendData("NO_LICENSE")
            AddToLog("Request for license type " & strRequest & " from " & strUserName & ", no licenses available")
        Else
            ' Found a key match, send it to the program
            strKeyName = pKeys(arrayIndex).KeyName

            ' Get the current code and format the string
            strUserKey = pKeys(arrayIndex).KeyCode
            ' The stored code is shown with dashes after the fourth and eighth characters, for
            ' example "ABCD1234EFGH" becomes "ABCD-1234-EFGH".
            strUserKey = Strings.Left(strUserKey, 4) & "-" & Mid(strUserKey, 5, 4) & "-" & Mid(strUserKey, 9)

            ' The key name is the user part of the encrypted text and the client's version string
            ' is the seed, so the client needs that same string to decrypt it.
            result = EncryptLicense(strUserKey, strKeyName, strVersion)
            mySocketTCP(Index).SendData(result)

            ' Mark the key as in use so it won't be given to anyone else
            With pKeys(arrayIndex)
                .Status = StatusEnum.IN_USE
                .StatusDate = Now()
                .ClientName = strUserName
                .ClientIP = strIPAddress
                .UseCount += 1
                .WatchDog = WatchDogValue
            End With

            AddToLog("Request for license type " & strRequest & " from " & strUserName & ", license serial number " & pKeys(arrayIndex).KeySerial)
            UpdateUI(arrayIndex)
            UpdateStatusBar()
        End If
        Exit Sub
ErrorHandler:
        Dim sDetail As String
        sDetail = "Error in frmMain::CMD_License_Request, Index=" & Index & " - " & Err.Number & ", " & Err.Description
        AddToLog(sDetail)
    End Sub

    ''' <summary>
    ''' Handles a client's release. Each release lowers UseCount, and the key returns to AVAILABLE
    ''' only when the count reaches 0. For example, two grants to the same client give UseCount 2:
    ''' the first release leaves the key IN_USE and the second frees it.
    ''' </summary>
    Private Sub CMD_License_Release(Index As Integer, strMsg As String)
        On Error GoTo ErrorHandler

        Dim strSerial As String
        Dim arrayIndex As Integer
        Dim lTime As Long = 0

        ' Request from program to release a license
        strSerial = GetSplitItem(strMsg, 1)
        If strSerial = "" Then Exit Sub

        arrayIndex = GetArrayIndex(strSerial)
        If arrayIndex > 0 Then
            With pKeys(arrayIndex)
                .UseCount -= 1
                If .UseCount < 0 Then .UseCount = 0

                If .UseCount = 0 Then
                    ' The elapsed time is measured from the StatusDate set when the key was
                    ' granted and is logged only when positive.
                    lTime = DateDiff(DateInterval.Second, CDate(pKeys(arrayIndex).StatusDate), Now())
                    .Status = StatusEnum.AVAILABLE
                    .StatusDate = Now()
                    .ClientName = ""
                    .ClientIP = ""
                    .WatchDog = 0
                End If

                If lTime > 0 Then
                    AddToLog("License released, serial number " & strSerial & ", elapsed time = " & SecondsToTime(lTime))
                Else
                    AddToLog("License released, serial number " & strSerial)
                End If
                UpdateUI(arrayIndex)
                UpdateStatusBar()
            End With
        End If
        Exit Sub
ErrorHandler:
        Dim sDetail As String
        sDetail = "Error in frmMain::CMD_License_Release, Index=" & Index & " - " & Err.Number & ", " & Err.Description
        AddToLog(sDetail)
    End Sub

    ''' <summary>
    ''' Moves a key to CHECKED_OUT when checkout is allowed. Replies "CHECKOUT_NOT_ALLOWED",
    ''' "CHECKOUT_FAIL" for a missing or unknown serial, or "CHECKOUT_SUCCESS". The change is saved
    ''' at once.
    ''' </summary>
    Private Sub CMD_License_Checkout(Index As Integer, strMsg As String)
        On Error GoTo ErrorHandler

        If AllowLicenseCheckout = False Then
            mySocketTCP(Index).SendData("CHECKOUT_NOT_ALLOWED")
            Exit Sub
        End If

        ' Check out/in a single previously used floating license
        Dim strSerial As String
        Dim arrayIndex As Integer
        Dim strStatus As String
        Dim elapsedTime As Long

        strSerial = GetSplitItem(strMsg, 1)
        If strSerial = "" Then
            mySocketTCP(Index).SendData("CHECKOUT_FAIL")
            Exit Sub
        End If

        arrayIndex = GetArrayIndex(strSerial)
        If arrayIndex <= 0 Then
            mySocketTCP(Index).SendData("CHECKOUT_FAIL")
            Exit Sub
        End If

        ' The old status is captured before it is overwritten. Both sides of the later comparison
        ' go through CStr, so they compare in the same form.
        strStatus = CStr(pKeys(arrayIndex).Status)
        elapsedTime = DateDiff(DateInterval.Second, CDate(pKeys(arrayIndex).StatusDate), Now())

        With pKeys(arrayIndex)
            ' The key is taken from whatever status it had, and its watchdog is cleared. The
            ' watchdog only counts IN_USE keys, so a checked-out key stays out until checked in or
            ' reset.
            .Status = StatusEnum.CHECKED_OUT
            .StatusDate = Now()
            .UseCount = 0
            .WatchDog = 0
        End With

        If strStatus = CStr(StatusEnum.IN_USE) Then
            AddToLog("License checked out by " & pKeys(arrayIndex).ClientName & ", serial number " & strSerial & ", elapsed time in use = " & SecondsToTime(elapsedTime))
        Else
            AddToLog("License checked out by " & pKeys(arrayIndex).ClientName & ", serial number " & strSerial)
        End If
        UpdateUI(arrayIndex)
        ' Saving here means the checkout survives a service restart.
        SaveLicenseFile()
        UpdateStatusBar()

        mySocketTCP(Index).SendData("CHECKOUT_SUCCESS")
        Exit Sub
ErrorHandler:
        Dim sDetail As String
        sDetail = "Error in frmMain::CMD_License_Checkout, Index=" & Index & " - " & Err.Number & ", " & Err.Description
        AddToLog(sDetail)
    End Sub

    ''' <summary>
    ''' Keeps a key alive: an IN_USE key gets its watchdog reset to 60 and its serial's stopwatch
    ''' restarted for the list highlight. Any other status, a missing serial or an unknown serial
    ''' gets "REFRESH_FAILURE".
    ''' </summary>
    Private Sub CMD_License_Refresh(Index As Integer, strMsg As String)
        On Error GoTo ErrorHandler
        Dim strSerial As String = ""
        Dim arrayIndex As Integer

        strSerial = GetSplitItem(strMsg, 1)
        If strSerial = "" Then
            mySocketTCP(Index).SendData("REFRESH_FAILURE")
            Exit Sub
        End If

        arrayIndex = GetArrayIndex(strSerial)
        If arrayIndex <= 0 Then
            mySocketTCP(Index).SendData("REFRESH_FAILURE")
            Exit Sub
        End If

        With pKeys(arrayIndex)
            If .Status = StatusEnum.IN_USE Then
                .WatchDog = WatchDogValue
                mySocketTCP(Index).SendData("REFRESH_SUCCESS")

                ' Add the serial number to the pinglist array
                PingListAdd(strSerial)

                Exit Sub
            End If
        End With

        mySocketTCP(Index).SendData("REFRESH_FAILURE")
        Exit Sub
ErrorHandler:
        Dim sDetail As String
        sDetail = "Error in frmMain::CMD_License_Refresh, Index=" & Index & " - " & Err.Number & ", " & Err.Description
        AddToLog(sDetail)
    End Sub

    ''' <summary>
    ''' Returns a checked-out key to IN_USE for a client. Field 1 is decrypted with field 2 as the
    ''' seed and must give the dashed key code followed by the owner name. Fields 3 and 4 give the
    ''' client name and IP. Replies "CHECKIN_SUCCESS" or "CHECKIN_FAIL".
    ''' </summary>
    Private Sub CMD_License_Checkin(Index As Integer, strMsg As String)
        On Error GoTo ErrorHandler

        ' Check in a previously checked out floating license
        Dim strSerial As String
        Dim arrayIndex As Integer
        Dim strKeyCode As String
        Dim strUserName As String
        Dim strClient As String
        Dim strIP As String
        Dim lTime As Long

        strSerial = GetSplitItem(strMsg, 1)
        If strSerial = "" Then GoTo Failure

        strKeyCode = GetSplitItem(strMsg, 2)
        If strKeyCode = "" Then GoTo Failure

        strClient = GetSplitItem(strMsg, 3)
        strIP = GetSplitItem(strMsg, 4)

        strKeyCode = DecryptLicense(strSerial, strKeyCode)

        ' The first 14 characters are the dashed code, for example "ABCD-1234-EFGHUSER1" gives
        ' code "ABCD1234EFGH" and name "USER1". Anything of 14 characters or less fails.
        If Len(strKeyCode) > 14 Then
            strSerial = strKeyCode.Substring(0, 14)
            strSerial = Replace(strSerial, "-", "")
            strUserName = Trim(Mid(strKeyCode, 15))
        Else
            GoTo Failure
        End If

        ' Add the license back to the pool of available so it doesn't have to be recreated.
        AddLicense(strUserName, strSerial)

        ' Find the applicable array index
        For arrayIndex = 1 To UBound(pKeys)
            With pKeys(arrayIndex)
                ' Keys are matched by code, not serial, ignoring case.
                If .KeyCode.ToUpper = strSerial.ToUpper Then
                    ' Perform the checkin
                    lTime = DateDiff(DateInterval.Second, CDate(pKeys(arrayIndex).StatusDate), Now())

                    ' The key becomes IN_USE with a full watchdog, so after check-in the client
                    ' must refresh like any other user.
                    .Status = StatusEnum.IN_USE
                    .StatusDate = Now()
                    .ClientName = strClient
                    .ClientIP = strIP
                    .UseCount += 1
                    .WatchDog = WatchDogValue

                    AddToLog("License check in by " & strClient & ", serial number " & pKeys(arrayIndex).KeySerial & ", elapsed time checked out = " & SecondsToTime(lTime))

                    UpdateUI(arrayIndex)
                    UpdateStatusBar()
                    SaveLicenseFile()
                    mySocketTCP(Index).SendData("CHECKIN_SUCCESS")
                    Exit Sub
                End If
            End With
        Next

Failure:
        mySocketTCP(Index).SendData("CHECKIN_FAIL")
        Exit Sub
ErrorHandler:
        Dim sDetail As String
        sDetail = "Error in frmMain::CMD_License_Checkin, Index=" & Index & " - " & Err.Number & ", " & Err.Description
        AddToLog(sDetail)
    End Sub

    ''' <summary>
    ''' Adds a key sent by the UI. Field 1 is decrypted with field 2 as the seed into the dashed
    ''' code followed by either a plain user name or "name::status::client::date". Writes
    ''' "ADD_SUCCESS", "ADD_DUPLICATE" or "ADD_FAIL" to the reply file.
    ''' </summary>
    Private Sub CMD_License_Add(strMsg As String)
        On Error GoTo ErrorHandler

        Dim encryptedMsg As String
        Dim keyMsg As String
        Dim strKeyCode As String
        Dim code As String
        Dim UserName As String
        Dim strStatus As String = ""
        Dim strClientName As String = ""
        Dim strStatusDate As String = ""
        Dim parsedKey As Boolean = False
        Dim aryKeyData() As String

        ' Add a license to the EvnoLio object
        encryptedMsg = GetSplitItem(strMsg, 1)
        If encryptedMsg = "" Then GoTo Failure

        keyMsg = GetSplitItem(strMsg, 2)
        If keyMsg = "" Then GoTo Failure

        ' The license content is passed encrypted, the password to the decryption algorithm is the product key itself.
        strKeyCode = DecryptLicense(encryptedMsg, keyMsg)

        If Len(strKeyCode) > 14 Then
            ' The product key is at the beginning of the file
            code = strKeyCode.Substring(0, 14)
            ' Removing the dashes gives the stored form of the code, for example "ABCD-1234-EFGH"
            ' becomes "ABCD1234EFGH".
            code = Replace(code, "-", "")

            ' The user name is after the code
            strKeyCode = Mid(strKeyCode, 15)

            If strKeyCode.Contains("::") Then
                ' Breakout the username and status data
                aryKeyData = Split(strKeyCode, "::")
                ' Padding to four elements keeps the index reads below in range; missing trailing
                ' fields become Nothing.
                ReDim Preserve aryKeyData(3)

                UserName = aryKeyData(0)
                strStatus = aryKeyData(1)
                strClientName = aryKeyData(2)
                strStatusDate = aryKeyData(3)

                parsedKey = True
            Else
                ' Just the username
                UserName = strKeyCode.Trim
            End If

        Else
            GoTo Failure
        End If

        Dim addResult As Integer
        ' With status data the key keeps its given status, client and date. Otherwise it is added
        ' as AVAILABLE with the current time.
        If parsedKey = True Then
            ' Add the key using the passed data
            addResult = AddLicense(UserName, code, StringToStatus(strStatus), strClientName, strStatusDate)
        Else
            ' Default to adding the key as just available
            addResult = AddLicense(UserName, code)
        End If

        If addResult = 0 Then
            ' Save the license file
            SaveLicenseFile()
            UpdateStatusBar()
            ' The description and serial logged are from the last DeconstructKey call, the one
            ' AddLicense just made for this key.
            AddToLog("New license was added for " & GenerateProductDescription() & ", serial number " & GenerateSerial())
            IO.File.WriteAllText(UIReplyFile, "ADD_SUCCESS")
            Exit Sub
        ElseIf addResult = 1 Then
            IO.File.WriteAllText(UIReplyFile, "ADD_DUPLICATE")
            Exit Sub
        End If

Failure:
        IO.File.WriteAllText(UIReplyFile, "ADD_FAIL")
        Exit Sub
ErrorHandler:
        Dim sDetail = "Error in frmMain::CMD_License_Add - " & Err.Number & ", " & Err.Description
        AddToLog(sDetail)
        AddToLog("strUserName = " & UserName)
        ' The product key is logged as asterisks of the same length, so only its length appears.
        AddToLog("strProductKey = " & StrDup(Len(code), "*"))
        AddToLog("strStatus = " & strStatus)
        AddToLog("strClientName = " & strClientName)
        AddToLog("strStatusDate = " & strStatusDate)
    End Sub

    ''' <summary>
    ''' Deletes a key by serial, but only while it is AVAILABLE. Replies "REMOVE_SUCCESS", or
    ''' "REMOVE_FAILURE" for a missing or unknown serial or any other status.
    ''' </summary>
    Private Sub CMD_License_Remove(strMsg As String)
        On Error GoTo ErrorHandler

        ' Remove a license from the EvnoLio object
        Dim strSerial As String
        Dim arrayIndex As Integer

        strSerial = GetSplitItem(strMsg, 1)
        If strSerial = "" Then GoTo Failure
        arrayIndex = GetArrayIndex(strSerial)

        If arrayIndex > 0 Then
            ' Don't allow this to proceed unless the key is in the "available" state
            If pKeys(arrayIndex).Status = StatusEnum.AVAILABLE Then
                RemoveLicenseFromArray(arrayIndex)
                SaveLicenseFile()
                UpdateStatusBar()
                AddToLog("License removed, serial number " & strSerial)
                IO.File.WriteAllText(UIReplyFile, "REMOVE_SUCCESS")
                Exit Sub
            End If
        End If

Failure:
        IO.File.WriteAllText(UIReplyFile, "REMOVE_FAILURE")
        Exit Sub

ErrorHandler:
        Dim sDetail = "Error in frmMain::CMD_License_Remove - " & Err.Number & ", " & Err.Description
        AddToLog(sDetail)
    End Sub

    ''' <summary>
    ''' Sets a key to LOCKED from any status and saves. The watchdog only counts IN_USE keys, so a
    ''' locked key keeps its client fields until it is reset. Replies "LOCK_SUCCESS" or
    ''' "LOCK_FAILURE".
    ''' </summary>
    Private Sub CMD_License_Lock(strMsg As String)
        On Error GoTo ErrorHandler

        ' Lock a license so it can never be used in EvnoLio object
        Dim strSerial As String
        Dim arrayIndex As Integer

        strSerial = GetSplitItem(strMsg, 1)
        If strSerial = "" Then GoTo Failure

        arrayIndex = GetArrayIndex(strSerial)
        If arrayIndex > 0 Then
            pKeys(arrayIndex).Status = StatusEnum.LOCKED
            SaveLicenseFile()
            UpdateStatusBar()
            AddToLog("License locked, serial number " & strSerial)
            IO.File.WriteAllText(UIReplyFile, "LOCK_SUCCESS")
            Exit Sub
        End If

Failure:
        IO.File.WriteAllText(UIReplyFile, "LOCK_FAILURE")
        Exit Sub
ErrorHandler:
        Dim sDetail = "Error in frmMain::CMD_License_Lock - " & Err.Number & ", " & Err.Description
        AddToLog(sDetail)
    End Sub

    ''' <summary>
    ''' Returns a key in any status other than AVAILABLE to AVAILABLE, clearing its client, use
    ''' count and watchdog. The UI and the file are updated. A key that is already available gets
    ''' "RESET_FAILURE", the same as an unknown serial.
    ''' </summary>
    Private Sub CMD_License_Reset(strMsg As String)

        ' Unlock or return a license to the available state
        Dim strSerial As String = ""
        Dim arrayIndex As Integer

        On Error GoTo ErrorHandler

        strSerial = GetSplitItem(strMsg, 1)
        If strSerial = "" Then GoTo Failure

        arrayIndex = GetArrayIndex(strSerial)
        If arrayIndex > 0 Then
            With pKeys(arrayIndex)
                If .Status <> StatusEnum.AVAILABLE Then
                    .Status = StatusEnum.AVAILABLE
                    .StatusDate = Now()
                    .ClientName = ""
                    .ClientIP = ""
                    .UseCount = 0
                    .WatchDog = 0
                    UpdateUI(arrayIndex)
                    SaveLicenseFile()
                    UpdateStatusBar()
                    AddToLog("License was reset, serial number " & strSerial)
                    IO.File.WriteAllText(UIReplyFile, "RESET_SUCCESS")
                    Exit Sub
                End If
            End With
        End If

Failure:
        IO.File.WriteAllText(UIReplyFile, "RESET_FAILURE")
        Exit Sub
ErrorHandler:
        Dim sDetail = "Error in frmMain::CMD_License_Reset - " & Err.Number & ", " & Err.Description
        AddToLog(sDetail)
    End Sub

    ''' <summary>
    ''' Changes whether checkout is allowed and reports the resulting setting. Only the exact text
    ''' "TRUE" turns it on and any other non-empty value turns it off. An empty value leaves the
    ''' setting alone and just reports it.
    ''' </summary>
    Private Sub CMD_Allow_Checkout(strMsg As String)
        Dim value As String

        ' Set the use of 1-way activation
        On Error GoTo ErrorHandler
        value = GetSplitItem(strMsg, 1)
        If value <> "" Then AllowLicenseCheckout = (value = "TRUE")
        If value <> "" Then AddToLog("The state of the ""allow license checkout"" setting was changed to " & value)

        If AllowLicenseCheckout = True Then
            IO.File.WriteAllText(UIReplyFile, "ALLOW_LICENSE_CHECKOUT_TRUE")
        Else
            IO.File.WriteAllText(UIReplyFile, "ALLOW_LICENSE_CHECKOUT_FALSE")
        End If
        Exit Sub
ErrorHandler:
        Dim sDetail = "Error in frmMain::CMD_Allow_Checkout - " & Err.Number & ", " & Err.Description
        AddToLog(sDetail)
    End Sub

    ''' <summary>
    ''' Stores a new adapter description. The listeners are rebuilt only when the value actually
    ''' changed, and the reply always echoes the current description.
    ''' </summary>
    Private Sub CMD_ListenerDescription(strMsg As String)
        Dim value As String
        Dim NetworkChanged As Boolean

        ' Set the adapter description
        On Error GoTo ErrorHandler
        value = GetSplitItem(strMsg, 1)
        NetworkChanged = ListenerAdapterDescription <> value
        If NetworkChanged = True Then
            ListenerAdapterDescription = value
            AddToLog("The setting ""Listener Adapter Description"" was changed to:  """ & value & """")
        End If

        lblHostName.Text = ListenerAdapterDescription & " : " & ListenerIPAddress & " : " & ListenerPortNumber

        If NetworkChanged = True Then
            ShutdownListeners()
            CreateNewTCPListener(1)
            CreateNewUDPListener()
        End If

        IO.File.WriteAllText(UIReplyFile, "LISTENER_DESCRIPTION:" & ListenerAdapterDescription)
        Exit Sub
ErrorHandler:
        Dim sDetail = "Error in frmMain::CMD_ListenerDescription - " & Err.Number & ", " & Err.Description
        AddToLog(sDetail)
    End Sub

    ''' <summary>
    ''' Stores a new listener IP when IsSameIP says it differs, then rebuilds the listeners so they
    ''' bind to it. The reply echoes the address in use.
    ''' </summary>
    Private Sub CMD_ListenerAddress(strMsg As String)
        Dim value As String
        Dim NetworkChanged As Boolean

        ' Set the listener ip address
        On Error GoTo ErrorHandler
        value = GetSplitItem(strMsg, 1)

        NetworkChanged = Not IsSameIP(ListenerIPAddress, value)
        If NetworkChanged = True Then
            ListenerIPAddress = value
            AddToLog("The setting ""Listener IP Address"" was changed to " & value)
        End If

        lblHostName.Text = ListenerAdapterDescription & " : " & ListenerIPAddress & " : " & ListenerPortNumber

        If NetworkChanged = True Then
            ShutdownListeners()
            CreateNewTCPListener(1)
            CreateNewUDPListener()
        End If

        IO.File.WriteAllText(UIReplyFile, "LISTENER_ADDRESS:" & ListenerIPAddress)
        Exit Sub
ErrorHandler:
        Dim sDetail = "Error in frmMain::CMD_ListenerAddress - " & Err.Number & ", " & Err.Description
        AddToLog(sDetail)
    End Sub

    Private Sub CMD_ListenerPort(strMsg As String)
        Dim value As String
        Dim NetworkChanged As Boolean

        ' Set the listener port
        On Error GoTo ErrorHandler
        value = GetSplitItem(strMsg, 1)
        ' The port is compared numerically through Val, so "05000" and "5000" count as the same
        ' and cause no rebuild.
        NetworkChanged = ListenerPortNumber <> Val(value)
        If NetworkChanged = True Then
            ListenerPortNumber = value
            AddToLog("The setting ""Listener Port Number"" was changed to " & value)
        End If

        lblHostName.Text = ListenerAdapterDescription & " : " & ListenerIPAddress & " : " & ListenerPortNumber

        If NetworkChanged = True Then
            ShutdownListeners()
            CreateNewTCPListener(1)
            CreateNewUDPListener()
        End If

        IO.File.WriteAllText(UIReplyFile, "LISTENER_PORT:" & ListenerPortNumber)
        Exit Sub
ErrorHandler:
        Dim sDetail = "Error in frmMain::CMD_ListenerPort - " & Err.Number & ", " & Err.Description
        AddToLog(sDetail)
    End Sub

    ''' <summary>
    ''' Turns UI command-file monitoring on or off. Enabling handles any command file already
    ''' waiting, then starts a watcher on *.cmd files in the service folder. The watcher's handler
    ''' only sets UIWatchEventTriggered, which the timer checks.
    ''' </summary>
    Public Sub UICommandFileWatcherEnable(bEnable As Boolean)
        UIWatchEventTriggered = False

        If bEnable = False Then
            RemoveHandler UIFileWatcher.Changed, AddressOf UIWatcherEvent
            UIFileWatcher.EnableRaisingEvents = False
        Else
            Try
                ' Process any existing command files in the service folder
                ProcessUICommandFiles()

                ' Watch for new command files from the UI
                UIFileWatcher = New IO.FileSystemWatcher
                With UIFileWatcher
                    .Path = strServicePath
                    .Filter = "*.cmd"
                    ' Only last-write changes are reported. Creating or renaming a file without
                    ' writing to it does not trigger processing.
                    .NotifyFilter = IO.NotifyFilters.LastWrite
                    .EnableRaisingEvents = True
                End With
                AddHandler UIFileWatcher.Changed, AddressOf UIWatcherEvent

                AddToLog("")
                AddToLog("UI command file monitoring has been enabled...")
                AddToLog("Watching folder:  " & strServicePath)
                AddToLog("")
            Catch ex As Exception
                AddToLog("UI command file monitor start error!")
                AddToLog(ex.ToString)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs on the watcher's thread. It only sets the flag, and TmrUpdate_Tick does the work on the
    ''' UI thread.
    ''' </summary>
    Private Sub UIWatcherEvent(ByVal source As Object, ByVal e As System.IO.FileSystemEventArgs)
        UIWatchEventTriggered = True
    End Sub

    ''' <summary>
    ''' Reads the single UI command file and dispatches on the text before the first ':'. Each
    ''' handler gets the whole command and picks its own fields, and the file is deleted afterwards.
    ''' Unknown commands are deleted without a reply.
    ''' </summary>
    Private Sub ProcessUICommandFiles()
        Dim intRetryCount As Integer = 0
        Dim strCommand As String

        UIWatchEventTriggered = False

        If IO.File.Exists(UICMDFile) = True Then
            'Try to process the command file until it's free to delete...
            TMRLastUICommand = Now()

            Do While True
                Try
                    strCommand = IO.File.ReadAllText(UICMDFile)
                    If strCommand <> "" Then
                        Dim cmdParts() As String = Split(strCommand, ":")
                        If IsNothing(cmdParts(0)) = False Then
                            Select Case cmdParts(0).Trim
                                Case "NCP_UI_DISCONNECT"
                                    UIConnected = False
                                    lblUIConnected.Text = "UI Not Connected"
                                    lblUIConnected.BackColor = Color.LightGray
                                    lblUIConnected.ForeColor = Color.White
                                    AddToLog("The UI is disconnecting...")

                                Case "NCP_GET_LICFILE"
                                    CMD_Get_License_File()

                                Case "NCP_LICENSE_ADD"
                                    CMD_License_Add(strCommand)

                                Case "NCP_LICENSE_REMOVE"
                                    CMD_License_Remove(strCommand)

                                Case "NCP_LICENSE_LOCK"
                                    CMD_License_Lock(strCommand)

                                Case "NCP_LICENSE_RESET"
                                    CMD_License_Reset(strCommand)

                                Case "NCP_ALLOW_CHECKOUT"
                                    CMD_Allow_Checkout(strCommand)

                                Case "NCP_LISTENER_DESCRIPTION"
                                    CMD_ListenerDescription(strCommand)

                                Case "NCP_LISTENER_ADDRESS"
                                    CMD_ListenerAddress(strCommand)

                                Case "NCP_LISTENER_PORT"
                                    CMD_ListenerPort(strCommand)

                            End Select
                        End If
                    End If
                    ' Any exception, including a read failure while the UI is still writing the
                    ' file, retries the whole read and dispatch.
                    MyFileDelete(UICMDFile)
                Catch ex As Exception
                    ' Wait 50ms and try again
                    intRetryCount += 1
                    ' Up to six attempts are made, with 50 ms between them, before giving up.
                    If intRetryCount > 5 Then Exit Do
                    Dwell(50)
                    Continue Do
                End Try
                Exit Do
            Loop

            If intRetryCount > 5 Then
                AddToLog("Error processing UI command file:  " & UICMDFile)
                ' The flag is set again so the next timer tick retries the same file.
                UIWatchEventTriggered = True
            End If

        End If
    End Sub

    ''' <summary>
    ''' Accepts a pending connection on the slot that raised the event, then starts a new listener
    ''' in the first empty slot. If no slot is empty, the loop ends one past UBound and
    ''' CreateNewTCPListener adds a slot. For example, with slots 1 and 2 in use the new listener
    ''' goes to slot 3.
    ''' </summary>
    Private Sub MySocketTCP_ConnectionRequest(sender As Object)
        On Error GoTo ErrorHandler

        Dim intCount As Integer
        Dim newIndex As Integer
        Dim intIndex As Integer

        newIndex = UBound(mySocketTCP)
        ' The Tag set in CreateNewTCPListener tells which slot raised the event.
        intIndex = CInt(sender.Tag)
        TMRLastTCPActivity = Now

        If IsNothing(mySocketTCP) = True Then
            ' Do nothing...
        Else
            If intIndex < LBound(mySocketTCP) Or intIndex > UBound(mySocketTCP) Then
                ' Do nothing...
            ElseIf IsNothing(mySocketTCP(intIndex)) = True Then
                ' Do nothing...
            Else
                mySocketTCP(intIndex).Accept()
                ' A connection arriving ends HandleUDPCommand_HOSTNAME's reply loop.
                UDPReplying = False

                For intCount = 1 To UBound(mySocketTCP)
                    If IsNothing(mySocketTCP(intCount)) = True Then Exit For
                Next

                intIndex = intCount

                CreateNewTCPListener(intIndex)
                ' This records the number of slots, not the number of open connections.
                TotalConnections = UBound(mySocketTCP)
            End If
        End If
        Exit Sub
ErrorHandler:
        Dim sDetail As String
        sDetail = "Error in frmMain::MySocketTCP_ConnectionRequest"
        sDetail = sDetail & ", newIndex=" & intIndex & " - " & Err.Number & ", " & Err.Description
        AddToLog(sDetail)
    End Sub

    ''' <summary>
    ''' Handles exactly one request per connection. The whole message is upper-cased, so commands,
    ''' serials and names all arrive upper case. The socket is disposed once the handler has
    ''' replied.
    ''' </summary>
    Private Sub MySocketTCP_DataArrival(sender As Object)
        On Error GoTo ErrorHandler

        Dim strMsg As String = ""
        Dim strProcessedMsg As String
        Dim intIndex As Integer

        intIndex = CInt(sender.Tag)
        TMRLastTCPActivity = Now

        If IsNothing(mySocketTCP(intIndex)) = True Then Exit Sub

        strMsg = mySocketTCP(intIndex).GetData()
        strProcessedMsg = strMsg.ToUpper()

        ' The command is the text before the first ':'. The handlers read the remaining fields
        ' from the same message.
        Dim msgParts() As String = Split(strProcessedMsg, ":")

        If IsNothing(msgParts(0)) = False Then
            Select Case msgParts(0).Trim
                Case "NCP_LICENSE_REQUEST"
                    CMD_License_Request(intIndex, strProcessedMsg)

                Case "NCP_LICENSE_RELEASE"
                    CMD_License_Release(intIndex, strProcessedMsg)

                Case "NCP_LICENSE_CHECKOUT"
                    CMD_License_Checkout(intIndex, strProcessedMsg)

                Case "NCP_LICENSE_REFRESH"
                    CMD_License_Refresh(intIndex, strProcessedMsg)

                Case "NCP_LICENSE_CHECKIN"
                    CMD_License_Checkin(intIndex, strProcessedMsg)

            End Select
        End If

        mySocketTCP(intIndex).Dispose()
        Exit Sub
ErrorHandler:
        Dim sDetail As String
        sDetail = "Error in frmMain::MySocketTCP_DataArrival, Index=" & intIndex & " - " & Err.Number & ", " & Err.Description
        AddToLog(sDetail)
    End Sub

    ''' <summary>
    ''' Disposes the socket and empties its slot, so ConnectionRequest can reuse the slot for a
    ''' later listener.
    ''' </summary>
    Private Sub MySocketTCP_Disconnected(sender As Object)
        On Error GoTo ErrorHandler

        Dim intIndex As Integer

        TMRLastTCPActivity = Now
        intIndex = CInt(sender.Tag)
        mySocketTCP(intIndex).Dispose()
        mySocketTCP(intIndex) = Nothing

        Exit Sub
ErrorHandler:
        Dim sDetail As String
        sDetail = "Error in frmMain::MySocketTCP_Close, Index = " & intIndex & " - " & Err.Number & ", " & Err.Description
        AddToLog(sDetail)
    End Sub

    ''' <summary>
    ''' Disposes the failing socket and empties its slot. Errors on slot 1, the main listener, are
    ''' not logged.
    ''' </summary>
    Private Sub MySocketTCP_SocketError(sender As Object, errCode As Integer, errMsg As String)
        Dim intIndex As Integer

        On Error GoTo ErrorHandler
        TMRLastTCPActivity = Now
        intIndex = CInt(sender.Tag)

        mySocketTCP(intIndex).Dispose()
        mySocketTCP(intIndex) = Nothing
        If intIndex <> 1 Then AddToLog("A TCP socket error occurred, closing connection #" & intIndex)
        Exit Sub
ErrorHandler:
        Dim sDetail As String
        sDetail = "Error in frmMain::MySocketTCP_SocketError, Index = " & intIndex & " - " & Err.Number & ", " & Err.Description
        AddToLog(sDetail)
    End Sub

    ''' <summary>
    ''' Disposes any current UDP socket, waits 500 ms, then listens again on the broadcast address
    ''' with ports plus 2 and plus 1. Errors from either step are ignored, which can leave
    ''' mySocketUDP empty until the next tick recreates it.
    ''' </summary>
    Private Sub CreateNewUDPListener()
        Try
            ' Shutdown the listener, then create a new one.
            If IsNothing(mySocketUDP) = False Then
                mySocketUDP.Dispose()
                mySocketUDP = Nothing
                Dwell(500)
            End If
        Catch ex As Exception
            ' No exceptions to report here
        End Try

        Try
            ' Set the UDP port to +2 -- EvnoLio standard
            ' Setup a listener to handle UDP commands (ip port, message port)
            mySocketUDP = New ucSocketControl()
            mySocketUDP.Protocol = ucSocketControl.ProtocolEnum.UDP
            mySocketUDP.Listen(BroadcastIPAddress, ListenerPortNumber + 2, ListenerPortNumber + 1)
        Catch ex As Exception
            ' No exceptions to report here
        End Try
    End Sub

    Private Sub CreateNewTCPListener(index As Integer)
        Try
            ' The slot array grows to the requested index, for example index 3 with UBound 2
            ' resizes it to 3. The array must already exist, as ShutdownListeners leaves it.
            If index > UBound(mySocketTCP) Then ReDim Preserve mySocketTCP(index)

            ' Setup a listener to handle commands
            mySocketTCP(index) = New ucSocketControl
            With mySocketTCP(index)
                .Protocol = ucSocketControl.ProtocolEnum.TCP
                ' The slot index is stored in Tag so each event handler can find this socket in
                ' mySocketTCP.
                .Tag = index
            End With

            AddHandler mySocketTCP(index).ConnectionRequest, AddressOf MySocketTCP_ConnectionRequest
            AddHandler mySocketTCP(index).DataArrival, AddressOf MySocketTCP_DataArrival
            AddHandler mySocketTCP(index).Disconnected, AddressOf MySocketTCP_Disconnected
            AddHandler mySocketTCP(index).SocketError, AddressOf MySocketTCP_SocketError
            ' Every listener slot binds the same IP and port. The third argument follows the same
            ' pattern as the UDP listener, the port plus 1.
            mySocketTCP(index).Listen(ListenerIPAddress, ListenerPortNumber, ListenerPortNumber + 1)

            ' Creating a listener counts as TCP activity, so a rebuild restarts the 120-second
            ' idle count.
            TMRLastTCPActivity = Now
        Catch ex As Exception
            AddToLog("Error starting the TCP listener!")
            AddToLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Disposes every TCP socket in slots 0 to UBound, closing open client connections too. The
    ''' array is then reset to two empty slots, ready for CreateNewTCPListener(1).
    ''' </summary>
    Private Sub ShutdownListeners()
        Dim cnt As Integer

        ' Shutdown the listeners so they can be reset
        If IsNothing(mySocketTCP) = False Then
            For cnt = 0 To UBound(mySocketTCP)
                If IsNothing(mySocketTCP(cnt)) = False Then
                    mySocketTCP(cnt).Dispose()
                    mySocketTCP(cnt) = Nothing
                End If
            Next
        End If

        ReDim mySocketTCP(1)
    End Sub

    ''' <summary>
    ''' Records a refresh for a serial. The first serial creates both arrays at size 1. A known
    ''' serial restarts its stopwatch, and a new serial is appended with a running stopwatch. The
    ''' two arrays always grow together so their indexes stay paired.
    ''' </summary>
    Private Sub PingListAdd(strSerial As String)
        If IsNothing(strPingList) = True Then
            ReDim strPingList(1)
            ReDim swPingList(1)
            strPingList(1) = strSerial
            swPingList(1) = New Stopwatch
            swPingList(1).Start()
        Else
            Dim cnt As Integer
            Dim ubnd As Integer

            ' Check if the serial number is already in the array
            For cnt = 1 To UBound(strPingList)
                If strPingList(cnt) = strSerial Then Exit For
            Next

            If cnt > UBound(strPingList) Then
                ' Not in the array, add it
                ubnd = strPingList.Length

                ReDim Preserve strPingList(ubnd)
                ReDim Preserve swPingList(ubnd)

                strPingList(ubnd) = strSerial
                swPingList(ubnd) = New Stopwatch
                swPingList(ubnd).Start()
            Else
                ' Already in the array, reset the clock
                swPingList(cnt).Restart()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Deletes a serial's entry by shifting later entries of both arrays down one place and
    ''' shrinking both by one, so the indexes stay paired. When the arrays do not exist yet, they
    ''' are created with only slot 0.
    ''' </summary>
    Private Sub PingListRemove(strSerial As String)
        ' Remove a serial from the strPingList array
        Dim ext As Integer
        Dim cnt As Integer

        If IsNothing(strPingList) = True Then
            ReDim strPingList(0)
            ReDim swPingList(0)
        Else
            ' Find the requested engine serial index
            For cnt = 1 To UBound(strPingList)
                If strPingList(cnt) = strSerial Then Exit For
            Next

            If cnt = UBound(strPingList) Then
                ReDim Preserve strPingList(UBound(strPingList) - 1)
                ReDim Preserve swPingList(UBound(swPingList) - 1)
            Else
                ' For example, removing index 1 of 3 copies entry 2 to 1 and entry 3 to 2, then
                ' the arrays shrink to upper bound 2.
                For ext = cnt To UBound(strPingList) - 1
                    strPingList(ext) = strPingList(ext + 1)
                    swPingList(ext) = swPingList(ext + 1)
                Next

                ext = UBound(strPingList) - 1

                ReDim Preserve strPingList(ext)
                ReDim Preserve swPingList(ext)
            End If
        End If
    End Sub

End Class
