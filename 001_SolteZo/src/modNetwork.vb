' Builds and queries a module-level list of network adapters, and offers host, gateway and DNS
' lookups plus IPv4 text validation. GetNetworkAdapters must run first: it rebuilds
' myNetworkAdapters and myNetworkAdapterCount, which NetworkStatusSummary, GetWirelessAdapterName
' and GetWirelessAdapterCount then read from index 1 upward. For each adapter it keeps, it calls
' GetNetworkAdapterInfo to fill in the description and first IPv4 address, then composes a summary
' line for the log. The lookup functions return an empty string when nothing suitable is found,
' and StrSplitItem is the local helper that extracts octets.
Imports System.Management
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets

Module modNetwork

    ''' <summary>
    ''' Equals the upper bound of myNetworkAdapters, because entries occupy slots 1 through this
    ''' count and slot 0 stays empty.
    ''' </summary>
    Public myNetworkAdapterCount As Int32
    Public myNetworkAdapters() As NetworkAdapterInfoStruct
    Private TestThreadRunning As Boolean = False
    Private AdapterResetting As Boolean = False


    Public Structure NetworkAdapterInfoStruct
        Public Name As String
        Public Type As String
        Public Description As String
        Public Summary As String
        Public IPAddress As String
    End Structure

    '*---------------------------------------------------------
    '* Network Stuff
    '*---------------------------------------------------------

    Public Sub NetworkStatusSummary()

        ' The list is rebuilt first so the log reflects the adapters present at the time of the
        ' call.
        GetNetworkAdapters()
        For Each V As NetworkAdapterInfoStruct In myNetworkAdapters
            ' Slot 0 is never filled, so its Name is Nothing, which VB compares as equal to "",
            ' and it is skipped here.
            If V.Name <> "" Then
                AddToLog(V.Summary)
            End If
        Next

    End Sub


    Public Sub GetNetworkAdapters()

        Dim sName As String = ""
        Dim sType As String = ""
        Dim sDescription As String
        Dim strSummary As String

        ' The array is reset to a single unused slot 0 so the 1-based filling below starts fresh
        ' on each call.
        myNetworkAdapterCount = 0
        ReDim myNetworkAdapters(0)

        ' Any exception during enumeration ends the loop silently and keeps the entries added so
        ' far.
        Try

            Dim adapters() As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces()

            For Each adapter In adapters
                sDescription = adapter.Description.ToUpper

                ' Adapters whose uppercased description contains BLUE, LOOP or VIRTUAL are left
                ' out of the list entirely.
                If Not (sDescription.Contains("BLUE") Or sDescription.Contains("LOOP") Or sDescription.Contains("VIRTUAL")) Then
                    myNetworkAdapterCount += 1
                    ' The array grows by one for each adapter kept, which keeps
                    ' myNetworkAdapterCount equal to UBound.
                    ReDim Preserve myNetworkAdapters(myNetworkAdapterCount)

                    With myNetworkAdapters(myNetworkAdapterCount)
                        .Name = adapter.Name
                        .Type = adapter.NetworkInterfaceType.ToString
                        ' The adapter is looked up again by name, and Description and IPAddress
                        ' come back ByRef; they stay Nothing if there is no match or no IPv4
                        ' address.
                        GetNetworkAdapterInfo(adapter.Name, .Description, .IPAddress)

                        ' The summary joins the quoted name, the IP and the description with "  :
                        ' ", passes the name and IP to PadString with widths 26 and 17, and
                        ' appends the type in parentheses.
                        strSummary = PadString(Chr(34) & .Name & Chr(34), 26, " ") & "  :  "
                        strSummary = strSummary & PadString(.IPAddress, 17, " ") & "  :  "
                        strSummary = strSummary & .Description & "  (" & .Type & ")"

                        .Summary = strSummary

                    End With

                End If

            Next


        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Chooses one wireless adapter from the list built by GetNetworkAdapters and does no
    ''' enumeration of its own.
    ''' </summary>
    Public Function GetWirelessAdapterName() As String

        Dim i As Int32
        ' With exactly one wireless entry, that entry is returned whatever its description.
        ' Otherwise the first wireless entry whose description lacks BROADCOM wins. For example,
        ' with two wireless entries where only the first mentions BROADCOM, the second one's name
        ' is returned.
        If GetWirelessAdapterCount() = 1 Then
            For i = 1 To myNetworkAdapterCount
                With myNetworkAdapters(i)
                    If .Type.ToUpper.Contains("WIRELESS") Then
                        Return .Name
                    End If
                End With
            Next
        Else
            For i = 1 To myNetworkAdapterCount
                With myNetworkAdapters(i)
                    If .Type.ToUpper.Contains("WIRELESS") Then
                        If Not .Description.ToUpper.Contains("BROADCOM") Then
                            Return .Name
                        End If
                    End If
                End With
            Next
        End If

        ' Reached when no wireless entry qualifies, which includes an empty list.
        Return ""

    End Function

    Public Function GetWirelessAdapterCount() As Int32

        Dim Cnt As Int32
        Dim i As Int32

        Cnt = 0
        ' Counts entries whose Type text contains WIRELESS, which matches the Wireless80211 name
        ' of NetworkInterfaceType.
        For i = 1 To myNetworkAdapterCount
            With myNetworkAdapters(i)
                If .Type.ToUpper.Contains("WIRELESS") Then
                    Cnt += 1

                End If
            End With
        Next

        Return Cnt

    End Function

    ' get this adpters Descrption & IP Address
    Public Sub GetNetworkAdapterInfo(strProfileName As String, ByRef strDescription As String, ByRef strIP As String)

        Dim adapters() As NetworkInterface
        Dim adapter As NetworkInterface

        Try

            adapters = NetworkInterface.GetAllNetworkInterfaces()

            For Each adapter In adapters
                ' The name match ignores case.
                If adapter.Name.ToUpper = strProfileName.ToUpper Then
                    strDescription = adapter.Description

                    For Each ip As UnicastIPAddressInformation In adapter.GetIPProperties().UnicastAddresses
                        ' Only IPv4 addresses are taken, and the first one wins; IPv6 entries are
                        ' passed over.
                        If ip.Address.AddressFamily = Sockets.AddressFamily.InterNetwork Then
                            strIP = ip.Address.ToString()
                            Exit For
                        End If
                    Next
                    ' The search stops at the first adapter whose name matches.
                    Exit For
                End If
            Next

        Catch ex As Exception

        End Try

    End Sub

    Public Function GetMyIPAddress() As String

        Dim strHostName As String
        Dim strIPv4 As String
        Dim firstOctet As String
        strHostName = Dns.GetHostName
        strIPv4 = ""

        ' Then using host name, get the IP address using the DNS resolver.

        Dim myIP As IPHostEntry = Dns.GetHostEntry(strHostName)
        For Each ip In myIP.AddressList
            strIPv4 = ip.ToString()
            firstOctet = StrSplitItem(strIPv4, ".", 0)

            If (ip.AddressFamily = Sockets.AddressFamily.InterNetwork) Then

                If firstOctet <> "169" And firstOctet <> "127" And firstOctet <> "192" Then
                    Return strIPv4
                End If
            ElseIf firstOctet = "169" Or firstOctet = "127" Or firstOctet = "192" Then
                Return ""
            End If
        Next

        Return ""

    End Function

    Public Function GetGatewayIPAddress() As String

        Dim nics() As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces()
        Dim properties As IPInterfaceProperties
        Dim gateway As GatewayIPAddressInformationCollection

        For Each adapter As NetworkInterface In nics
            If adapter.OperationalStatus = NetworkInformation.OperationalStatus.Up Then
                properties = adapter.GetIPProperties()

                gateway = properties.GatewayAddresses
                For Each g As GatewayIPAddressInformation In gateway
                    If g.Address.ToString <> "0.0.0.0" Then
                        Return g.Address.ToString
                    End If
                Next
            End If
        Next

        Return ""

    End Function

    Public Function GetIPFromURL(iURLString As String) As String

        Dim ipHE As System.Net.IPHostEntry
        Dim sIPAddress As String

        sIPAddress = ""

        Try

            ' Any resolution failure returns "" at once; otherwise the first IPv4 address in the
            ' result is returned, or "" if there is none.
            ipHE = Dns.GetHostEntry(iURLString)
        Catch ex As Exception
            Return ""
        End Try

        For Each ipadr As IPAddress In ipHE.AddressList
            If ipadr.AddressFamily = Sockets.AddressFamily.InterNetwork Then
                sIPAddress = ipadr.ToString
                Return sIPAddress
            End If
        Next

        Return sIPAddress

    End Function

	Public Function IsValidIP(strIP As String) As Boolean

		Dim tAry() As String

		tAry = Split(strIP, ".")

		' make sure we have enough sets
		If UBound(tAry) <> 3 Then
			Return False
		End If

		' make sure there are numbers
		If Not IsNumeric(tAry(0)) Then
			Return False
		End If
		If Not IsNumeric(tAry(1)) Then
			Return False
		End If
		If Not IsNumeric(tAry(2)) Then
			Return False
		End If
		If Not IsNumeric(tAry(3)) Then
			Return False
		End If

		If Val(tAry(0)) < 0 Or Val(tAry(0)) > 255 Then
			Return False
		End If
		If Val(tAry(1)) < 0 Or Val(tAry(1)) > 255 Then
			Return False
		End If
		If Val(tAry(2)) < 0 Or Val(tAry(2)) > 255 Then
			Return False
		End If
		If Val(tAry(3)) < 0 Or Val(tAry(3)) > 255 Then
			Return False
		End If

		Return True

	End Function

	Public Sub GetNetworkInfo()

		Dim nics() As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces()
		Dim properties As IPInterfaceProperties
		Dim gateways As GatewayIPAddressInformationCollection

		For Each adapter As NetworkInterface In nics
			' Writes one log line for every interface, unfiltered, with its name, type and
			' operational status.
			AddToLog(adapter.Name & " -> " & adapter.NetworkInterfaceType.ToString & " -> status:  " & adapter.OperationalStatus.ToString)
			If adapter.OperationalStatus = NetworkInformation.OperationalStatus.Up Then
				properties = adapter.GetIPProperties()

				gateways = properties.GatewayAddresses
			End If
		Next

	End Sub

	'*--------------------------------------------------------------------------------------------------------
	'* MISC FUNCTIONS
	'*--------------------------------------------------------------------------------------------------------

	Private Function StrSplitItem(iString As String, sDelimiter As String, iIndex As Int32) As String

		' *********************************************************************
		' *																	*
		' * Use this function to make sure you don't get misleading results	*
		' * if the request index is not present                                *
		' *																	*
		' *********************************************************************

		On Error GoTo L0

		Dim tRetStr As String = ""
		Dim Temp As String
		Dim tAry() As String

		Temp = iString
		If IsNothing(Temp) Then
			Temp = ""
		End If

		tAry = Split(Temp, sDelimiter)
		If iIndex < 0 Then
			tRetStr = tAry(UBound(tAry)).Trim
		Else
			If iIndex <= UBound(tAry) Then
				tRetStr = tAry(iIndex).Trim
			End If
		End If

		Return tRetStr

L0:
		Return ""

	End Function

End Module
