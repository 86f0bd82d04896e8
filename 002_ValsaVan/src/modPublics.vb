' Holds the program-wide constants, paths, flags and settings. It also defines the license record
' and its status enum. Paths are built once, at module start-up, from the install folder. The
' settings properties read and write values in the VB per-user registry store under the AppT name.
' Each property has a default that is returned when nothing has been saved yet.
Imports System.Runtime.InteropServices

Module modPublics

#Region "Constants"

    Public Declare Function LockWindowUpdate Lib "user32" (ByVal hWnd As Integer) As Integer

    ''' <summary>
    ''' AppT is the application name under which every setting in this module is stored.
    ''' </summary>
    Public Const AppT As String = "EvnoLio LORVIRA Service"
    Public Const RegT As String = "EvnoLio LORVIRA Service"
    Public Const MsgWidth As Integer = 80

#End Region

#Region "Variables"

    Public eKeyStr As String
    Public pKeys() As EvnoLioLicense

    ''' <summary>
    ''' These name ASCII control characters by their codes so they can be used in text.
    ''' </summary>
    Public Const _NUL As String = Chr(0)
    Public Const _SOH As String = Chr(1)
    Public Const _STX As String = Chr(2)
    Public Const _ETX As String = Chr(3)
    Public Const _EOT As String = Chr(4)
    Public Const _ENQ As String = Chr(5)
    Public Const _ACK As String = Chr(6)
    Public Const _TAB As String = Chr(9)
    Public Const _LF As String = Chr(10)
    Public Const _CR As String = Chr(13)
    Public Const _XON As String = Chr(17)
    Public Const _DC2 As String = Chr(18)
    Public Const _XOFF As String = Chr(19)
    Public Const _DC4 As String = Chr(20)
    Public Const _NAK As String = Chr(21)
    Public Const _ETB As String = Chr(23)
    Public Const _SPC As String = " "
    Public Const _QS As String = Chr(34)
    Public Const _CRLF As String = vbCrLf

    Public AppPath As String = Application.StartupPath
    Public strInstallPath As String = "C:\SolteZo"
    Public myDataFolder As String = "C:\SolteZo"

    ''' <summary>
    ''' These paths are combined once when the module starts. Changing strInstallPath later does not
    ''' update them.
    ''' </summary>
    Public strServicePath As String = IO.Path.Combine(strInstallPath, "Service")
    Public strLoggingPath As String = IO.Path.Combine(strInstallPath, "Logs")
    Public licenseFilePath As String = IO.Path.Combine(strServicePath, "evnolio_license.key")
    Public logFilePath As String = IO.Path.Combine(strLoggingPath, "valsavan_log.txt")

    ''' <summary>
    ''' The network monitoring thread polls this flag to know when to exit.
    ''' </summary>
    Public AppClosing As Boolean = False

    Public AutoSaveInterval As Integer = 900

    Public UICMDFile As String = IO.Path.Combine(strServicePath, "ui.cmd")
    Public UIReplyFile As String = IO.Path.Combine(strServicePath, "ui.reply")
    Public UIUpdateFile As String = IO.Path.Combine(strServicePath, "ui.update")

    Public UIFileWatcher As New System.IO.FileSystemWatcher
    Public UIConnected As Boolean = False
    Public UIWatchEventTriggered As Boolean = False


    ''' <summary>
    ''' Example: version 2.5 gives "v2.05". Build and revision numbers are left out.
    ''' </summary>
    Public ReadOnly Property MyAppVersion As String
        Get
            Dim strRet As String = ""
            Dim myAssemblyVersion As Version = My.Application.Info.Version
            strRet &= "v" & myAssemblyVersion.Major & "." & Format(myAssemblyVersion.Minor, "00")
            myAssemblyVersion = Nothing
            Return strRet
        End Get
    End Property

#End Region

#Region "Structures and Enumerations"

    ''' <summary>
    ''' Status holds a StatusEnum that StringToStatus and StatusToString in modMain convert to and
    ''' from text.
    ''' </summary>
    Public Structure EvnoLioLicense
        Dim KeyName As String
        Dim KeyCode As String
        Dim KeySerial As String
        Dim Product As String
        Dim ProductCode As Integer
        Dim MajorVer As Integer
        Dim MinorVer As Integer
        Dim Status As StatusEnum
        Dim StatusDate As String
        Dim ClientName As String
        Dim ClientIP As String
        Dim UseCount As Integer
        Dim WatchDog As Integer
    End Structure

    Public Enum StatusEnum
        ''' <summary>
        ''' As 0, NONE is the default for a new record and the fallback for unrecognised status
        ''' text.
        ''' </summary>
        NONE = 0
        LOCKED = 1
        AVAILABLE = 2
        IN_USE = 3
        CHECKED_OUT = 4
    End Enum

#End Region

#Region "Functions - Registry Settings"

    Public Property AllowLicenseCheckout() As Boolean
        Get
            ' CLng(True) is saved as "-1", and Val("-1") = -1, which CBool reads as True. The
            ' default "0" reads as False.
            Return CBool(Val(GetSetting(AppT, "General", "Allow License Check Out", "0")))
        End Get
        Set(ByVal Value As Boolean)
            SaveSetting(AppT, "General", "Allow License Check Out", CLng(Value))
        End Set
    End Property

    Public Property ListenerAdapterDescription() As String
        Get
            Return GetSetting(AppT, "General", "Listener Adapter Description", "")
        End Get
        Set(ByVal Value As String)
            ' Nothing is stored as "", which is the same as the unset default.
            If IsNothing(Value) Then Value = ""
            SaveSetting(AppT, "General", "Listener Adapter Description", Value)
        End Set
    End Property

    ''' <summary>
    ''' The network thread treats a saved address that matches no current adapter as a configuration
    ''' change.
    ''' </summary>
    Public Property ListenerIPAddress() As String
        Get
            Return GetSetting(AppT, "General", "Listener TCP IP Address", "")
        End Get
        Set(ByVal Value As String)
            If IsNothing(Value) Then Value = ""
            SaveSetting(AppT, "General", "Listener TCP IP Address", Value)
        End Set
    End Property

    Public ReadOnly Property BroadcastIPAddress() As String
        Get
            ' Where UDP replies go, on port + 1.
            Return GetSetting(AppT, "General", "Broadcast IP Address", "255.255.255.255")
        End Get
    End Property

    Public Property ListenerPortNumber() As Integer
        Get
            ' When nothing is saved, the port is 50000. Text that is not numeric reads as 0
            ' through Val.
            Return CInt(Val(GetSetting(AppT, "General", "Listener TCP Port Number", "50000")))
        End Get
        Set(ByVal Value As Integer)
            SaveSetting(AppT, "General", "Listener TCP Port Number", Value)
        End Set
    End Property

    Public Property mySplitterPosition() As Integer
        Get
            ' When nothing is saved, the splitter position is 200.
            Return CInt(Val(GetSetting(AppT, "General", "Splitter Position", "200")))
        End Get
        Set(ByVal Value As Integer)
            SaveSetting(AppT, "General", "Splitter Position", Value)
        End Set
    End Property

#End Region

End Module
