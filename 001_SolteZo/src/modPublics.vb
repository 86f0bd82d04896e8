' Holds the application's shared constants, install and file paths, registry-backed settings and
' the license record type. The settings properties read and write through GetSetting and
' SaveSetting under the RegT application name. When nothing is stored, they fall back to defaults
' or to live network lookups from modNetwork. The path fields are computed once, when the module
' starts, from the fixed install root.
Imports Microsoft.Win32
Imports System.Net.NetworkInformation

Module modPublics

	' *** version number is in app properties...

	Public Const AppT = "SolteZo"
	Public Const MyAppName = AppT
	''' <summary>
	''' The application name for every GetSetting and SaveSetting call here, so changing it means
	''' values stored under the old name are no longer read.
	''' </summary>
	Public Const RegT = "SolteZo.v3"

	Public UIResponseTimeout As Boolean
	Public pKeys() As EvnoLioLicense
	Public AllowLicenseCheckOut As Boolean
	Public eKeyStr As String
	Public bClosing As Boolean

    Public AppPath As String = Application.StartupPath
    Public strInstallPath As String = "C:\SolteZo"
    ''' <summary>
    ''' Module fields initialise in declaration order, so these derived paths depend on
    ''' strInstallPath being declared above them.
    ''' </summary>
    Public strServicePath As String = IO.Path.Combine(strInstallPath, "Service")
    Public strLoggingPath As String = IO.Path.Combine(strInstallPath, "Logs")
    Public strDataFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)

    ' files used to communicate between UI <-> Service
    Public logFilePath As String = IO.Path.Combine(strLoggingPath, "soltezo_ui_log.txt")
    Public UICMDFile As String = IO.Path.Combine(strServicePath, "ui.cmd")
    Public UIReplyFile As String = IO.Path.Combine(strServicePath, "ui.reply")
    Public UIUpdateFile As String = IO.Path.Combine(strServicePath, "ui.update")
    Public MaxLogFileSize As Int32 = 10240000

    ''' <summary>
    ''' Each icon resource is converted to a bitmap once, when the module first initialises.
    ''' </summary>
    Public ReadOnly ICOInfo As Image = My.Resources.info.ToBitmap
    Public ReadOnly ICOQuestion As Image = My.Resources.question.ToBitmap
    Public ReadOnly ICOExclamation As Image = My.Resources.exclamation.ToBitmap

    #Region "LICENSE"

    ''' <summary>
    ''' One license record; pKeys holds these, and SortKeyTable orders them by KeyName, KeySerial,
    ''' Product, Status or ClientName.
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

	''' <summary>
	''' Values run from 0 to 4 in this order, and sorting by Status compares these numbers as text.
	''' </summary>
	Public Enum StatusEnum
		NONE
		LOCKED
		AVAILABLE
		IN_USE
		CHECKED_OUT
	End Enum

    #End Region


    ' * network
    Public Property SelectedAdapter As String
        Get
            Dim R As String = GetSetting(RegT, "General", "Selected Adapter", "")
            If R = "" Then
                ' select 1st item in list
                If UBound(myNetworkAdapters) > 0 Then
                    ' Falls back to the first adapter's Description, not its Name. This happens
                    ' only when GetNetworkAdapters has filled at least one slot after the unused
                    ' slot 0.
                    R = myNetworkAdapters(1).Description
                End If
            End If

            Return R
        End Get
        Set(value As String)
            ' Nothing is stored as "", so the getter's fallback applies again on the next read.
            If IsNothing(value) Then value = ""
            SaveSetting(RegT, "General", "Selected Adapter", value)
        End Set
    End Property

	' get the current app version info
	Public ReadOnly Property MyAppVersion As String
		Get
			Dim tVer As Version = My.Application.Info.Version
			Dim tDesc As String

			tDesc = My.Application.Info.Description
			' The minor version is zero-padded to two digits, so version 3.5 with description X
			' becomes "X v3.05".
			tDesc = tDesc & " v" & tVer.Major & "." & Format(tVer.Minor, "00")

			tVer = Nothing
			Return tDesc
		End Get
	End Property


	' gets/stores the ip address the scanners should use to connect to this listener
	Public Property ListenerIPAddress As String
		Get
			Dim R As String = GetSetting(RegT, "General", "Listener TCP IP Address", "")

			If R = "" Then
				' The looked-up address is returned but not saved, so it is recomputed on each
				' read until a value is set.
				R = GetMyIPAddress()
			End If

			Return R
		End Get
		Set(value As String)
			If IsNothing(value) Then value = ""
			SaveSetting(RegT, "General", "Listener TCP IP Address", value)
		End Set
	End Property

	' gets/stores the port number the scanners should use to connect to this listener
	Public Property ListenerPortNumber As Int32
		Get
			' Defaults to 50000 when unset. Val reads only the leading number, so stored text that
			' is not numeric yields 0.
			Return Val(GetSetting(RegT, "General", "Listener TCP Port Number", "50000"))
		End Get
		Set(value As Int32)
			SaveSetting(RegT, "General", "Listener TCP Port Number", CStr(value))
		End Set
	End Property


	'// ASCII Control Codes

	Public Const _NUL As String = vbNullChar
	''' <summary>
	''' Each Chr value is the ASCII code of the named control character; _QS is the double quote and
	''' _CRLF the two-character line ending.
	''' </summary>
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
	Public Const _SPC As String = Chr(32)
	Public Const _QS As String = Chr(34)
	Public Const _CRLF As String = Chr(13) & Chr(10)

End Module
