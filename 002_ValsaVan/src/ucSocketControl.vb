' Wraps a TCP or UDP socket in a control that reports connection, data arrival, send completion
' and errors through events. The constructor starts a background thread that loops every 25 ms.
' For TCP it makes the outgoing connection that Connect asks for through a flag, reads any bytes
' waiting on the stream into a shared receive string, or raises ConnectionRequest while a listener
' has a client pending. UDP receiving runs on a second thread that Listen starts. Received text
' builds up under a lock until GetData or GetDataAsByte takes it and clears it. Protocol must be
' set before Connect or Listen, and for TCP, Accept finishes a listen once ConnectionRequest has
' been raised.
#Region "  SOCKET CONTROL"

#Region "  OPTIONS"
Option Strict On
Option Explicit On
Option Infer Off
#End Region

#Region "  IMPORTS"
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
#End Region

Public Class ucSocketControl

#Region " CONSTRUCTION"

    ''' <summary>
    ''' The polling thread starts here and runs for the control's whole life, whatever the protocol.
    ''' As a background thread it does not keep the process alive on exit.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        strRcvData = ""
        IsListening = False
        myThreadTask = New System.Threading.Thread(AddressOf RXDataThread) With {.IsBackground = True}
        myThreadTask.Start()
    End Sub

    ''' <summary>
    ''' Clearing blnThreadRunning ends both receive loops after their current pass. The handler
    ''' waits in 10 ms steps for up to 5 seconds for the polling thread to finish, aborting it after
    ''' that. Disconnect runs only afterwards, so the thread is not reading from objects that are
    ''' being closed.
    ''' </summary>
    Private Sub UcSocketControl_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed

        blnThreadRunning = False
        Dim t As New Stopwatch

        t.Start()
        Do
            Thread.Sleep(10)
            If Not myThreadTask.IsAlive Then Exit Do
            If t.ElapsedMilliseconds > 5000 Then
                myThreadTask.Abort()
                Exit Do
            End If
        Loop
        Call Disconnect()

    End Sub

#End Region


#Region "  MEMBERS"

#Region "    EVENTS"

    Public Event ConnectionRequest(ByVal sender As Object)
    Public Event Connected(ByVal sender As Object)
    Public Event DataArrival(ByVal sender As Object)
    Public Event Disconnected(ByVal sender As Object)
    Public Event SendComplete(ByVal sender As Object)
    Public Event SocketError(ByVal sender As Object, ByVal ErrorNumber As Integer, ByVal ErrorDescription As String)

#End Region

#Region "    ENUM'S"

    Public Enum ProtocolEnum
        NONE = 0
        TCP = 1
        UDP = 2
    End Enum

#End Region

#Region "    DIM's"

    ''' <summary>
    ''' Chooses the branch taken in Listen, SendData and RXDataThread; with NONE none of them does
    ''' any socket work.
    ''' </summary>
    Dim myProtocol As ProtocolEnum = ProtocolEnum.NONE
    ''' <summary>
    ''' Receive buffer: both receive threads append to it, and GetData and GetDataAsByte read it and
    ''' empty it under RcvDataLock.
    ''' </summary>
    Private strRcvData As String
    Private ReadOnly RcvDataLock As New Object
    ''' <summary>
    ''' Set by Connect to ask the polling thread to make the TCP connection. The thread clears it
    ''' after trying, whatever the outcome.
    ''' </summary>
    Private blnConnectRequest As Boolean = False
    Private myThreadTask As System.Threading.Thread
    Private myUDPListenerTask As System.Threading.Thread
    ''' <summary>
    ''' Loop condition of both receive threads; set True when RXDataThread starts and False on
    ''' dispose.
    ''' </summary>
    Private blnThreadRunning As Boolean


    ' Common Data:
    Dim myTCPListener As TcpListener ' Listener
    Dim mySocket As System.Net.Sockets.Socket ' Client socket
    Dim myTCPClient As TcpClient ' TCP Client
    Dim myStream As NetworkStream
    Dim myUDPRcv As UdpClient
    Dim myUDPTx As UdpClient
    Dim myRemoteIP As String
    Dim myRemotePort As Integer
    Dim myListenerIP As String
    Dim myListenerPort As Integer
    Dim myBroadcastPort As Integer
    ''' <summary>
    ''' A read made up of only one or two null characters is dropped instead of being added to the
    ''' receive buffer.
    ''' </summary>
    Private Const _DNUL As String = ControlChars.NullChar & ControlChars.NullChar

#End Region

#End Region

#Region "  PROPERTIES"

    ''' <summary>
    ''' Written by the UI-side methods and by the polling thread; Connect polls it to learn when the
    ''' background connect has succeeded.
    ''' </summary>
    Public Property IsConnected As Boolean

    Public Property IsListening As Boolean

    Public Property Protocol() As ProtocolEnum

        Get
            Return myProtocol
        End Get
        Set(ByVal value As ProtocolEnum)
            myProtocol = value
        End Set

    End Property

    ''' <summary>
    ''' An invalid value leaves the old address in place. Null becomes "", which fails IsValidIP,
    ''' and host names such as "server" fail too because they do not split into four dotted parts.
    ''' </summary>
    Public Property RemoteHost() As String
        Get
            If IsNothing(myRemoteIP) Then myRemoteIP = ""
            Return myRemoteIP
        End Get
        Set(ByVal value As String)
            If IsNothing(value) Then value = ""
            If IsValidIP(value) Then myRemoteIP = value
        End Set
    End Property

    ''' <summary>
    ''' Values outside 0 to 65535 are ignored and the previous port is kept.
    ''' </summary>
    Public Property RemotePort() As Integer

        Get
            Return myRemotePort
        End Get
        Set(ByVal Value As Integer)
            If IsValidPortNumber(Value) Then myRemotePort = Value
        End Set

    End Property

    ''' <summary>
    ''' Gives the machine name, not an IP address.
    ''' </summary>
    ReadOnly Property LocalHost() As String

        Get
            Return My.Computer.Name
        End Get

    End Property

    ''' <summary>
    ''' Validated the same way as RemoteHost, but after a successful outgoing TCP connect the
    ''' polling thread overwrites it with the local address of that connection.
    ''' </summary>
    Public Property ListenerIP() As String
        Get
            If IsNothing(myListenerIP) Then myListenerIP = ""
            Return myListenerIP
        End Get
        Set(ByVal value As String)
            If IsNothing(value) Then value = ""
            If IsValidIP(value) Then myListenerIP = value
        End Set
    End Property

    Public Property ListenerPort() As Integer
        Get
            Return myListenerPort
        End Get
        Set(ByVal Value As Integer)
            If IsValidPortNumber(Value) Then myListenerPort = Value
        End Set
    End Property

    ''' <summary>
    ''' Destination port for the UDP transmitter that Listen creates.
    ''' </summary>
    Public Property BroadcastPort() As Integer
        Get
            Return myBroadcastPort
        End Get
        Set(ByVal Value As Integer)
            If IsValidPortNumber(Value) Then myBroadcastPort = Value
        End Set
    End Property

#End Region

#Region "  FUNCTIONS / SUBROUTINES"

    ' Connect: Called by a client to connect to a TCP host
    Public Function Connect(Optional ByVal strRemoteHost As String = "", Optional ByVal strRemotePort As String = "") As Boolean

        ' Empty arguments keep the current host and port. A non-numeric port string makes CInt
        ' throw here, before the Try, so the exception reaches the caller.
        If strRemoteHost <> "" Then RemoteHost = strRemoteHost
        If strRemotePort <> "" Then RemotePort = CInt(strRemotePort)
        Try
            IsConnected = False
            ' The connect itself happens on the polling thread; this method only raises the flag
            ' and waits.
            blnConnectRequest = True

            Dim recvTimeout As New Stopwatch

            recvTimeout.Start()
            ' Application.DoEvents keeps the UI responsive while this waits up to 10 seconds for
            ' the polling thread, which checks the flag every 25 ms, to set IsConnected.
            Do
                Application.DoEvents()
                If IsConnected Then
                    RaiseEvent Connected(Me)
                    Return True
                End If

            Loop Until recvTimeout.ElapsedMilliseconds >= 10000

        Catch ex As System.Exception
            RaiseEvent SocketError(Me, 1, "Connection error!")
            Return False
        End Try
        ' Reached only after the 10 second wait. It raises error 2 and returns IsConnected, which
        ' may have turned True just after the last check in the loop.
        RaiseEvent SocketError(Me, 2, "Connection timeout!")
        Return IsConnected 'checking if connected or not

    End Function

    ' Setup to listen for a TCP or UDP connection
    ' Call Accept to accept the pending connection
    Public Sub Listen(ByVal strListenerIP As String, ByVal strRxPort As String, ByVal strTxPort As String)

        ' These write the fields directly, so the listener IP and receive port skip the validation
        ' done by the properties; only the transmit port passes through BroadcastPort's range
        ' check.
        If strListenerIP <> "" Then myListenerIP = strListenerIP
        If strRxPort <> "" Then myListenerPort = CInt(strRxPort)
        If strTxPort <> "" Then BroadcastPort = CInt(strTxPort)

        Try
            Select Case myProtocol

                Case ProtocolEnum.NONE

                ' Clears any earlier client objects and starts listening. The polling thread then
                ' raises ConnectionRequest once a client is pending, and Accept takes it.
                Case ProtocolEnum.TCP
                    myTCPClient = Nothing
                    mySocket = Nothing
                    myStream = Nothing
                    myTCPListener = New TcpListener(IPAddress.Parse(myListenerIP), myListenerPort)
                    myTCPListener.Start()
                    IsListening = True

                ' The receiver binds the listener port on every local address. The transmitter is
                ' connected to ListenerIP:BroadcastPort, so SendData always goes there, and a
                ' broadcast address is allowed. UDP has no handshake, so the control counts as
                ' connected at once.
                Case ProtocolEnum.UDP
                    myUDPRcv = New UdpClient(myListenerPort)
                    myUDPTx = New UdpClient(myListenerIP, BroadcastPort) With {.EnableBroadcast = True, .DontFragment = True}
                    myUDPListenerTask = New System.Threading.Thread(AddressOf UDPDataListener) With {.IsBackground = True}
                    myUDPListenerTask.Start()
                    IsListening = True
                    IsConnected = True
            End Select
        Catch ex As Exception
            ' Error 3 covers any failure above, for example IPAddress.Parse on an empty ListenerIP
            ' or a port that is already in use.
            RaiseEvent SocketError(Me, 3, "Error opening listener!")
        End Try

    End Sub

    ' Accept a pending connection from a TCP listener
    Public Sub Accept()

        ' Does nothing unless a TCP listen is active and nothing is connected yet. If no client is
        ' pending, the only change is that blnConnectRequest is cleared.
        If IsListening And Not IsConnected Then
            Try
                If myTCPListener.Pending Then
                    myTCPClient = myTCPListener.AcceptTcpClient
                    mySocket = myTCPClient.Client
                    myStream = myTCPClient.GetStream()
                    ' The listener is stopped after one client is accepted, so each further
                    ' connection needs a new call to Listen.
                    myTCPListener.Stop()
                    myTCPListener = Nothing
                    IsConnected = True
                    IsListening = False
                    RaiseEvent Connected(Me)
                End If
            Catch ex As Exception
                IsConnected = False
                RaiseEvent SocketError(Me, 4, "Connection error!")
            End Try
            ' Cleared so the polling thread does not also start an outgoing connect.
            blnConnectRequest = False
        End If

    End Sub

    ''' <summary>
    ''' Each object is closed and set to Nothing, so calling this again is harmless. Disconnected is
    ''' raised only when a TCP client existed, so UDP sessions and listen-only sessions end without
    ''' that event. Error 5 covers a failure at any step.
    ''' </summary>
    Public Sub Disconnect()

        Try
            ' The UDP thread is stopped first because it blocks in Receive on myUDPRcv, which is
            ' closed further down.
            If Not IsNothing(myUDPListenerTask) Then If myUDPListenerTask.IsAlive Then myUDPListenerTask.Abort()
            ' Diconnect TCP Listener:
            If Not IsNothing(myTCPListener) Then
                myTCPListener.Stop()
                myTCPListener = Nothing
            End If

            ' Disconnect TCP Socket:
            If Not IsNothing(mySocket) Then
                mySocket.Close()
                mySocket = Nothing
            End If

            ' Disconnect TCP Stream:
            If Not IsNothing(myStream) Then
                myStream.Close()
                myStream = Nothing
            End If

            ' Disconnect TCP Client:
            If Not IsNothing(myTCPClient) Then
                myTCPClient.Close()
                myTCPClient = Nothing
                RaiseEvent Disconnected(Me)
            End If

            ' Disconnect UDP Receiver:
            If Not IsNothing(myUDPRcv) Then
                myUDPRcv.Close()
                myUDPRcv = Nothing
            End If

            ' Disconnect UDP Transmitter:
            If Not IsNothing(myUDPTx) Then
                myUDPTx.Close()
                myUDPTx = Nothing
            End If

        Catch ex As Exception
            RaiseEvent SocketError(Me, 5, "TCP disconnect error!")
        End Try

        ' This state reset runs even when closing raised an error.
        blnConnectRequest = False
        IsConnected = False
        IsListening = False
        strRcvData = ""

    End Sub

    ''' <summary>
    ''' Taking the text and clearing it inside one lock means no bytes that arrive between the two
    ''' steps are lost; returns "" when nothing has arrived.
    ''' </summary>
    Public Function GetData() As String

        Dim myData As String

        SyncLock RcvDataLock
            myData = strRcvData
            strRcvData = ""
        End SyncLock
        Return myData

    End Function

    Public Function GetDataAsByte() As Byte()

        Dim myData As String

        SyncLock RcvDataLock
            myData = strRcvData
            strRcvData = ""
        End SyncLock
        ' When nothing is buffered the string is empty, and StringToByteArray then returns
        ' Nothing, not an empty array.
        Return StringToByteArray(myData)

    End Function

    ' Send data string over an open connection
    Public Sub SendData(ByVal strData As String)

        ' Null or empty input returns without sending anything and without raising SendComplete.
        If IsNothing(strData) Then Exit Sub
        If strData = "" Then Exit Sub

        Dim myData() As Byte
        Dim strTemp As String
        Dim intIdx As Integer
        Dim myBuff() As Byte

        Try
            Select Case myProtocol

                Case ProtocolEnum.TCP
                    If IsNothing(myTCPClient) Then Exit Sub
                    If Not myTCPClient.Connected Then Exit Sub

                    strTemp = strData
                    ' The text is written in pieces no longer than the socket send buffer. For
                    ' example, with a size of 4, "ABCDEFGHIJ" goes out as "ABCD", "EFGH", "IJ".
                    intIdx = myTCPClient.SendBufferSize

                    Do
                        If strTemp.Length > intIdx Then
                            myBuff = StringToByteArray(Microsoft.VisualBasic.Strings.Left(strTemp, intIdx))
                            strTemp = Mid(strTemp, intIdx + 1)
                        Else
                            myBuff = StringToByteArray(strTemp)
                            strTemp = ""
                        End If
                        ' If the socket reports it is disconnected, the piece is skipped. The loop
                        ' still uses up the whole string and SendComplete is still raised.
                        If mySocket.Connected = True Then
                            myStream.Write(myBuff, 0, myBuff.Length)
                        End If
                    Loop Until strTemp = ""

                Case ProtocolEnum.UDP
                    ' Checks the receiver but sends on the transmitter; Listen creates both
                    ' together.
                    If IsNothing(myUDPRcv) Then Exit Sub
                    myData = StringToByteArray(strData)
                    myUDPTx.Send(myData, myData.Length)

            End Select

            ' Also raised when Protocol is NONE, since that case falls through the Select without
            ' sending.
            RaiseEvent SendComplete(Me)

        Catch ex As Exception
            RaiseEvent SocketError(Me, 6, "Data send error!")

        End Try
    End Sub

    ''' <summary>
    ''' Events raised here run their handlers on this background thread, so handlers that touch UI
    ''' controls must marshal to the UI thread themselves.
    ''' </summary>
    Private Sub RXDataThread()

        Dim myBuff() As Byte
        Dim i As Integer
        Dim strRcvData_ As String
        Dim strAddress As String
        Dim intP As Integer
        Dim blnDataIN As Boolean = False

        blnThreadRunning = True
        Do
            Select Case myProtocol

                Case ProtocolEnum.TCP
                    If blnConnectRequest Then
                        Try
                            myTCPClient = New TcpClient
                            myTCPClient.Connect(RemoteHost, RemotePort)
                            mySocket = myTCPClient.Client
                            myStream = myTCPClient.GetStream()
                            strAddress = mySocket.LocalEndPoint.ToString()
                            If Not IsNothing(strAddress) Then
                                intP = InStr(strAddress, ":")
                                If intP > 0 Then myListenerIP = Microsoft.VisualBasic.Strings.Left(strAddress, intP - 1)
                            End If
                            IsConnected = True
                        Catch ex As Exception
                            IsConnected = False
                            RaiseEvent SocketError(Me, 7, "Connection error!")
                        End Try
                        ' Cleared after success or failure, so a failed connect is not retried;
                        ' Connect then reaches its timeout.
                        blnConnectRequest = False
                    End If
                    If IsConnected Then
                        Try
                            If Not IsNothing(myStream) Then
                                If myStream.DataAvailable Then
                                    ' A VB array bound is the upper index, so the buffer holds
                                    ' ReceiveBufferSize+1 bytes. Only the i bytes actually read
                                    ' are turned into text.
                                    myBuff = New Byte(myTCPClient.ReceiveBufferSize) {}
                                    i = myStream.Read(myBuff, 0, myBuff.Length)
                                    strRcvData_ = ByteArrayToString(myBuff, i)
                                    SyncLock RcvDataLock
                                        If (strRcvData_ <> ControlChars.NullChar) And (strRcvData_ <> _DNUL) Then strRcvData &= strRcvData_
                                    End SyncLock
                                    blnDataIN = True
                                End If
                            End If
                        Catch ex As Exception
                            RaiseEvent SocketError(Me, 8, "TCP data read error!")
                        End Try
                    Else
                        ' While not connected, ConnectionRequest is raised again on every 25 ms
                        ' pass for as long as a client is pending and Accept has not been called.
                        Try
                            If Not IsNothing(myTCPListener) Then
                                If IsListening Then
                                    If myTCPListener.Pending Then
                                        RaiseEvent ConnectionRequest(Me)
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            RaiseEvent SocketError(Me, 9, "TCP connection error!")
                        End Try

                    End If

                ' UDP data is handled by UDPDataListener, not here.
                Case ProtocolEnum.UDP

            End Select

            ' DataArrival is raised at most once per pass, after the buffer has been updated under
            ' the lock.
            If blnDataIN Then
                RaiseEvent DataArrival(Me)
                blnDataIN = False
            End If

            ' AppClosing ends the thread without clearing blnThreadRunning.
            If AppClosing Then Exit Sub
            Thread.Sleep(25)
        Loop While blnThreadRunning

    End Sub

    Private Sub UDPDataListener()

        Dim myBuff() As Byte
        ' Receive takes this endpoint by reference and replaces it with each sender's address. The
        ' starting value only satisfies the argument, but parsing it needs a valid ListenerIP.
        Dim myIP As IPEndPoint = New IPEndPoint(IPAddress.Parse(myListenerIP), myListenerPort)
        Dim strRcvData_ As String

        Do
            Try
                strRcvData_ = ""
                ' Blocks until a datagram arrives. Exceptions, including the one raised when
                ' Disconnect closes the client, are swallowed and the loop carries on.
                myBuff = myUDPRcv.Receive(myIP)
                strRcvData_ = ByteArrayToString(myBuff, myBuff.Length)
                SyncLock RcvDataLock
                    strRcvData &= strRcvData_
                End SyncLock
                RaiseEvent DataArrival(Me)
            Catch ex As Exception
            End Try
            Thread.Sleep(25)

        Loop While blnThreadRunning

    End Sub

    Public Function ConnectionTest() As Boolean

        If IsNothing(myStream) Then Return False
        Try
            ' Writes one zero byte to the peer. Success means the local write was accepted, not
            ' that the peer got it. A peer using this control drops a read that is only a null
            ' byte, so the test byte does not show up in its data when it arrives alone.
            myStream.Write(New Byte(0 To 1) {}, 0, 1)
            Return True
        Catch ex As Exception
        End Try
        Return False

    End Function

#End Region

#Region "  FUNCTIONS"

    ''' <summary>
    ''' Each byte becomes the character Chr gives for its value, and sLength is capped at the array
    ''' length. For example, {72,105,0} with length 2 gives "Hi".
    ''' </summary>
    Private Function ByteArrayToString(ByVal iBytes As Byte(), ByVal sLength As Integer) As String

        Dim sString1 As String
        Dim i As Integer

        sString1 = ""
        If iBytes.Length = 0 Then Return ""
        If sLength = 0 Then Return ""
        If sLength > iBytes.Length Then sLength = iBytes.Length
        For i = 0 To sLength - 1
            sString1 += Chr(iBytes(i))
        Next i
        Return sString1

    End Function

    ''' <summary>
    ''' Does the reverse of ByteArrayToString, one byte per character through Asc. An empty string
    ''' returns Nothing.
    ''' </summary>
    Private Function StringToByteArray(ByVal iString As String) As Byte()

        Dim myBytes() As Byte
        Dim i As Integer

        If iString.Length = 0 Then Return Nothing
        ReDim myBytes(iString.Length - 1)
        For i = 0 To iString.Length - 1
            myBytes(i) = CByte(Asc(iString.Substring(i, 1)))
        Next i
        Return myBytes

    End Function

    Private Function IsValidIP(ByVal strIP As String) As Boolean

        Dim i As Integer
        Dim strOctet() As String

        strOctet = Split(strIP, ".")
        If strOctet.Length <> 4 Then Return False
        For i = 0 To 3
            If Not CheckValue(strOctet(i)) Then Return False
            If Val(strOctet(i)) < 0 Then Return False
            If Val(strOctet(i)) > 255 Then Return False
        Next i
        Return True

    End Function

    ''' <summary>
    ''' True when every character is a decimal digit; an empty string returns True because the loop
    ''' never runs.
    ''' </summary>
    Private Function CheckValue(ByVal iString As String) As Boolean
        Dim i As Integer
        Dim strC As String
        For i = 1 To Len(iString)
            strC = Mid(iString, i, 1)
            If InStr("0123456789", strC) = 0 Then Return False
        Next i
        Return True

    End Function

    Private Function IsValidPortNumber(ByVal iPort As Integer) As Boolean

        ' Accepts 0 through 65535, both ends included.
        If iPort < 0 Then Return False
        If iPort > 65535 Then Return False
        Return True

    End Function

#End Region

End Class
#End Region
