' Keeps a shared, 1-based table of the machine's network adapters in myNetworkAdapters and watches
' it for changes. GetNetworkAdapters rebuilds the table from the system's interfaces, leaving slot
' 0 empty. The background routine snapshots the table, rebuilds it and compares the two about
' every five seconds, logging the old and new setups when they differ. It also raises
' NetworkAdaptersChanged when the saved listener description and IP address do not resolve to the
' same adapter entry. The remaining functions find the host's IPv4 address, find the default
' gateway, ping, and check dotted IPv4 text.
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.NetworkInformation
Imports System.Threading
Imports System.Runtime.InteropServices

Module modNetwork

#Region "Structures and Enumerations"

    ''' <summary>
    ''' Summary is built from the other fields for logging and is not part of the comparison between
    ''' snapshots.
    ''' </summary>
    Public Structure NetworkAdapterInfoStruct
        Dim Name As String
        Dim Type As String
        Dim Description As String
        Dim Summary As String
        Dim Status As Boolean
        Dim IPAddress As String
    End Structure

#End Region

#Region "Public Variables"

    Public NetworkAdaptersChanged As Boolean
    Public myNetworkAdapterCount As Integer
    Public myNetworkAdapters() As NetworkAdapterInfoStruct

#End Region

#Region "Network Monitoring Thread"

    ''' <summary>
    ''' This routine expects myNetworkAdapters to be filled already, because its first pass clones
    ''' the array. It runs until AppClosing is set.
    ''' </summary>
    Public Sub CheckForAdapterChanges_Thread()
        Dim myOldNetworkAdapters() As NetworkAdapterInfoStruct
        Dim listenerDescriptionID As Integer
        Dim listenerIpID As Integer
        Dim myTimer As New Stopwatch
        NetworkAdaptersChanged = False
        Do
            ' Clone copies the structure values, so rebuilding the table cannot change this
            ' snapshot.
            myOldNetworkAdapters = DirectCast(myNetworkAdapters.Clone, NetworkAdapterInfoStruct())
            GetNetworkAdapters()
            If CompareNetworkConfig(myOldNetworkAdapters, myNetworkAdapters) Then
                ' No changes detected
                NetworkAdaptersChanged = False
            Else
                ' Changes detected...
                AddToLog(StrDup(MsgWidth, "*"))
                AddToLog(CenterString("  Changes have been detected in the network configuration  ", MsgWidth, "*"))
                AddToLog(StrDup(MsgWidth, "*"))
                NetworkAdaptersChanged = True
                AddToLog(StrDup(MsgWidth, "*"))
                AddToLog("Old adapter config:")
                ' Slot 0 always has an empty Name and is skipped here.
                For Each myAdapter As NetworkAdapterInfoStruct In myOldNetworkAdapters
                    If myAdapter.Name <> "" Then AddToLog(myAdapter.Summary)
                Next
                AddToLog(StrDup(MsgWidth, "*"))
                AddToLog("")
                AddToLog("New adapter config:")
                For Each myAdapter As NetworkAdapterInfoStruct In myNetworkAdapters
                    If myAdapter.Name <> "" Then AddToLog(myAdapter.Summary)
                Next
                AddToLog(StrDup(MsgWidth, "*"))
            End If

            ' This check runs on every pass and can override a "no change" result above. The flag
            ' is set if either saved value matches no adapter, or if they match different ones.
            ' Example: description found at entry 2 and IP at entry 3 sets it.
            listenerDescriptionID = IsSavedDescription(ListenerAdapterDescription)
            listenerIpID = IsSavedIPAddress(ListenerIPAddress)
            If listenerDescriptionID = 0 Or listenerIpID = 0 Or listenerDescriptionID <> listenerIpID Then
                NetworkAdaptersChanged = True
            End If

            ' Sleeping in 100 ms steps means a shutdown is noticed within about 100 ms instead of
            ' after the full five seconds.
            myTimer.Restart()
            Do
                Thread.Sleep(100)
                If AppClosing Then Exit Do
            Loop Until myTimer.ElapsedMilliseconds > 5000
            If AppClosing Then Exit Do

        Loop
    End Sub

    ''' <summary>
    ''' This rebuilds the shared adapter table as a side effect before logging it.
    ''' </summary>
    Public Sub ShowNetworkAdapterSummary()
        AddToLog(StrDup(MsgWidth, "*"))
        AddToLog("Network adapter summary:")
        GetNetworkAdapters()
        For Each myAdapter As NetworkAdapterInfoStruct In myNetworkAdapters
            If myAdapter.Name <> "" Then AddToLog(myAdapter.Summary)
        Next
        AddToLog(PadString("Default gateway IP address", 26, " ") & "  :  " & GetGatewayIPAddress)
        AddToLog(StrDup(MsgWidth, "*"))
    End Sub

#End Region

#Region "Functions - Network, Controllers"

    ''' <summary>
    ''' Entries are compared by position from index 1. The same adapters listed in a different order
    ''' count as a change, and so does a different count.
    ''' </summary>
    Private Function CompareNetworkConfig(ByVal myNA1() As NetworkAdapterInfoStruct, ByVal myNA2() As NetworkAdapterInfoStruct) As Boolean
        Dim iLoop As Integer
        If UBound(myNA1) <> UBound(myNA2) Then Return False
        For iLoop = 1 To UBound(myNA1)
            With myNA1(iLoop)
                If .Name <> myNA2(iLoop).Name Then Return False
                If .Type <> myNA2(iLoop).Type Then Return False
                If .Description <> myNA2(iLoop).Description Then Return False
                If .IPAddress <> myNA2(iLoop).IPAddress Then Return False
                If .Status <> myNA2(iLoop).Status Then Return False
            End With
        Next iLoop
        Return True
    End Function

    ''' <summary>
    ''' The match ignores case, and the result is the adapter's 1-based index, or 0 if none matches.
    ''' When the loop ends without Exit For, iLoop is one past UBound, which the test below detects.
    ''' An empty table also gives 0.
    ''' </summary>
    Public Function IsSavedDescription(ByVal strDescription As String) As Integer
        Dim iLoop As Integer
        For iLoop = 1 To UBound(myNetworkAdapters)
            If myNetworkAdapters(iLoop).Description.ToUpper = strDescription.ToUpper Then Exit For
        Next iLoop
        If iLoop > UBound(myNetworkAdapters) Then
            Return 0
        Else
            Return iLoop
        End If
    End Function

    ''' <summary>
    ''' IsSameIP compares the four parts numerically, so leading zeros in a part do not prevent a
    ''' match. It returns 0 when no entry matches.
    ''' </summary>
    Public Function IsSavedIPAddress(ByVal strIPAddress As String) As Integer
        Dim iLoop As Integer
        For iLoop = 1 To UBound(myNetworkAdapters)
            If IsSameIP(myNetworkAdapters(iLoop).IPAddress, strIPAddress) Then Exit For
        Next iLoop
        If iLoop > UBound(myNetworkAdapters) Then
            Return 0
        Else
            Return iLoop
        End If
    End Function

    ''' <summary>
    ''' Only text that passes IsValidIP is pinged, with a 3000 ms timeout. Any exception counts as
    ''' unreachable.
    ''' </summary>
    Public Function PingIPAddress(ByVal strIPAddress As String) As Boolean
        If IsValidIP(strIPAddress) = False Then Return False
        Try
            If My.Computer.Network.Ping(strIPAddress, 3000) Then Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The count is reset and the array cut back to an empty slot 0, then grown by one for each
    ''' adapter that is kept. Adapters whose description contains "BLUE", "LOOP" or "VIRTUAL" are
    ''' skipped. If an exception occurs partway, the entries added so far remain.
    ''' </summary>
    Public Sub GetNetworkAdapters()
        Dim myDescription As String
        Dim myIP As String = ""
        Dim myDescUC As String = ""
        myNetworkAdapterCount = 0
        ReDim myNetworkAdapters(0)
        Try
            For Each adapter As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                myDescUC = adapter.Description.ToUpper
                If myDescUC.Contains("BLUE") Or myDescUC.Contains("LOOP") Or myDescUC.Contains("VIRTUAL") Then Continue For
                myNetworkAdapterCount += 1
                ReDim Preserve myNetworkAdapters(myNetworkAdapterCount)
                With myNetworkAdapters(myNetworkAdapterCount)
                    .Name = adapter.Name
                    .Type = adapter.NetworkInterfaceType.ToString
                    ' A second lookup by name fills the description and the first IPv4 address.
                    ' For an adapter without IPv4, IPAddress stays unset.
                    GetNetworkAdapterInfo(adapter.Name, .Description, .IPAddress)
                    ' The quoted name is padded to 26 characters so the " : " separators line up
                    ' in the log.
                    myDescription = PadString("""" & .Name & """", 26, " ") & "  :  "
                    myDescription &= .IPAddress & vbCrLf
                    myDescription &= .Description & "  (" & .Type & ")" & vbCrLf
                    .Summary = myDescription
                End With
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Names are compared without regard to case. Only the first IPv4 unicast address is taken, and
    ''' IPv6 is ignored. If no name matches, the ByRef arguments keep whatever values they had.
    ''' </summary>
    Public Sub GetNetworkAdapterInfo(ByVal strProfileName As String, ByRef strDescription As String, ByRef strIP As String)
        Dim myN As NetworkInterface
        Dim allN() As NetworkInterface
        Try
            allN = NetworkInterface.GetAllNetworkInterfaces
            For Each myN In allN
                If myN.Name.ToUpper = strProfileName.ToUpper Then
                    strDescription = myN.Description
                    For Each uniIpInfo As UnicastIPAddressInformation In myN.GetIPProperties.UnicastAddresses
                        If uniIpInfo.Address.AddressFamily = AddressFamily.InterNetwork Then
                            strIP = uniIpInfo.Address.ToString
                            Exit For
                        End If
                    Next
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    Public Function GetMyIPAddress() As String
        ' Return my IP address
        Dim strHostName As String
        Dim myHostEntry As IPHostEntry
        Dim strIPAddress As String
        Dim strFirstOctet As String
        strHostName = Dns.GetHostName()
        myHostEntry = Dns.GetHostEntry(strHostName)
        For Each ipaddr As IPAddress In myHostEntry.AddressList
            strIPAddress = ipaddr.ToString
            strFirstOctet = StrSplitItem(strIPAddress, ".", 0)

            ' The first IPv4 address from the host's DNS entry is returned unless its first octet
            ' is 169, 127 or 192.
            If ipaddr.AddressFamily = AddressFamily.InterNetwork Then
                If strFirstOctet <> "169" And strFirstOctet <> "127" And strFirstOctet <> "192" Then
                    Return strIPAddress
                End If
            Else
                If strFirstOctet = "169" Or strFirstOctet = "127" Or strFirstOctet = "192" Then Return ""
            End If
        Next
        Return ""
    End Function

    Public Function GetGatewayIPAddress() As String
        ' Get default gateway IP address.
        ' Return "" if none found or does not exist.
        On Error GoTo L0
        Dim networkInterfaces As NetworkInterface()
        Dim adapterProperties As IPInterfaceProperties
        Dim gateways As GatewayIPAddressInformationCollection
        Dim address As String

        ' Get list of all network interfaces.
        networkInterfaces = NetworkInterface.GetAllNetworkInterfaces()
        ' Loop through interfaces.
        For Each network As NetworkInterface In networkInterfaces
            ' Only check interfaces that have been activated.
            If network.OperationalStatus = OperationalStatus.Up Then
                ' Get configuration information for this interface.
                adapterProperties = network.GetIPProperties
                ' Get all gateway addresses for this interface.
                gateways = adapterProperties.GatewayAddresses
                For Each gateway As GatewayIPAddressInformation In gateways
                    address = gateway.Address.ToString()
                    ' A colon marks an IPv6 address, which is skipped.
                    If InStr(address, ":") = 0 Then
                        If IsSameIP(address, "0.0.0.0") = False Then
                            Return address
                        End If
                    End If
                Next gateway
            End If
        Next network
        Return ""
L0:
        Return GetGatewayIPAddress
    End Function

#End Region

#Region "Functions - Network, Application Usage"

    ''' <summary>
    ''' Both strings must have exactly four all-digit parts, compared numerically with Val. There is
    ''' no 0–255 range check here, unlike IsValidIP.
    ''' </summary>
    Public Function IsSameIP(ByVal strIP1 As String, ByVal strIP2 As String) As Boolean
        Dim iArray1() As String = Split(strIP1, ".")
        Dim iArray2() As String = Split(strIP2, ".")
        If iArray1.Length <> 4 Then Return False
        If iArray2.Length <> 4 Then Return False
        For iPart As Integer = 0 To 3
            If CheckValue(iArray1(iPart)) = False Then Return False
            If CheckValue(iArray2(iPart)) = False Then Return False
            If Val(iArray1(iPart)) <> Val(iArray2(iPart)) Then Return False
        Next
        Return True
    End Function

    Public Function IsValidIP(ByVal strIP As String) As Boolean
        Dim iArray() As String = Split(strIP, ".")
        ' A UBound of 3 means exactly four dot-separated parts.
        If UBound(iArray) <> 3 Then Return False
        For iPart As Integer = 0 To 3
            If CheckValue(iArray(iPart)) = False Then Return False
            If Val(iArray(iPart)) < 0 Then Return False
            If Val(iArray(iPart)) > 255 Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' An empty string returns True, because the loop never runs.
    ''' </summary>
    Public Function CheckValue(ByVal iString As String) As Boolean
        Dim strChar As String
        Dim iLen As Integer
        iLen = Len(iString)
        For iPos As Integer = 1 To iLen
            strChar = Mid(iString, iPos, 1)
            If InStr("0123456789", strChar) = 0 Then Return False
        Next
        Return True
    End Function

#End Region

End Module
