Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The built ValsaVan.exe, started under Mono in a fresh working folder with its listener and
''' broadcast addresses at 127.0.0.1 on a free port; SolteZo's settings point at the same port.
''' </summary>
Public Class Service
    Public Const App As String = "EvnoLio LORVIRA Service"
    Public Shared ReadOnly Running As New List(Of Process)
    ''' <summary>
    ''' A random port from 20000 to 59999 whose TCP port and next two ports are free; the discovery
    ''' exchange uses Port + 1 and Port + 2.
    ''' </summary>
    Public Shared ReadOnly Port As Integer = FreePort()
    ''' <summary>
    ''' Start reads Port, so this field has to stay after it, because shared initialisers run in the
    ''' order they are written.
    ''' </summary>
    Public Shared ReadOnly Folder As String = Start()

    Private Shared Function FreePort() As Integer
        Dim rnd As New Random
        Do
            Dim p As Integer = rnd.Next(20000, 60000)
            Try
                ' Each probe socket is closed again at once; a SocketException on any of the three
                ' ports makes the loop draw another number.
                Dim t As New TcpListener(IPAddress.Loopback, p) : t.Start() : t.Stop()
                For Each q As Integer In {p + 1, p + 2}
                    Using u As New UdpClient(q)
                    End Using
                Next
                Return p
            Catch ex As SocketException
            End Try
        Loop
    End Function

    Private Shared Function Start() As String
        SaveSetting(App, "General", "Listener TCP IP Address", "127.0.0.1")
        SaveSetting(App, "General", "Broadcast IP Address", "127.0.0.1")
        SaveSetting(App, "General", "Listener Adapter Description", "lo")
        SaveSetting(App, "General", "Listener TCP Port Number", Port)
        SaveSetting("SolteZo.v3", "General", "Listener TCP IP Address", "127.0.0.1")
        SaveSetting("SolteZo.v3", "General", "Listener TCP Port Number", Port)
        Dim f As String = Launch(Nothing)
        ' The test process works in the same folder, so relative paths in the UI code resolve to
        ' this service's files.
        Directory.SetCurrentDirectory(f)
        ' When the test domain unloads, every service that is still running is killed.
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() Running.ForEach(Sub(p) If Not p.HasExited Then p.Kill())
        Return f
    End Function

    ''' <summary>Starts a service in a new folder, with a license file if one is given.</summary>
    Public Shared Function Launch(licenseFile As String) As String
        Dim f As String = Path.Combine(Path.GetTempPath(), "valsavan-" & Guid.NewGuid.ToString("N"))
        ' Under Mono on Unix, "C:\SolteZo" is not a rooted path, so Path.Combine keeps it as a
        ' folder name below f.
        Dim svc As String = Path.Combine(f, "C:\SolteZo", "Service")
        Directory.CreateDirectory(svc)
        ' Written before the process starts, so the service finds the file at startup.
        If licenseFile IsNot Nothing Then File.WriteAllText(Path.Combine(svc, "evnolio_license.key"), licenseFile)
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ValsaVan.exe") & """") With {
            .WorkingDirectory = f, .UseShellExecute = False}
        Running.Add(Process.Start(psi))
        ' Blocks until the new log shows the startup line, or throws after 30 s.
        WaitForLog(f, "Startup completed")
        Return f
    End Function

    Public Shared Function Log(Optional f As String = Nothing) As String
        ' Without a folder, the main service's log is read; an IOException, which includes a
        ' missing file, gives an empty string, so callers simply poll again.
        Dim p As String = Path.Combine(If(f, Folder), "C:\SolteZo", "Logs", "valsavan_log.txt")
        Try
            Return File.ReadAllText(p)
        Catch ex As IOException
            Return ""
        End Try
    End Function

    Public Shared Sub WaitForLog(f As String, text As String, Optional ms As Integer = 30000)
        Dim sw = Stopwatch.StartNew()
        ' The whole log is searched, so a matching line left by an earlier test also ends the
        ' wait.
        Do Until Log(f).Contains(text)
            If sw.ElapsedMilliseconds > ms Then Throw New TimeoutException("no """ & text & """ in the service log")
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>Writes ui.cmd as the UI does and returns ui.reply.</summary>
    Public Shared Function Ask(cmd As String) As String
        Dim svc As String = Path.Combine(Folder, "C:\SolteZo", "Service")
        Dim reply As String = Path.Combine(svc, "ui.reply")
        ' Clearing any old reply first keeps a stale answer from being taken for this one.
        File.Delete(reply)
        File.WriteAllText(Path.Combine(svc, "ui.cmd"), cmd)
        Dim sw = Stopwatch.StartNew()
        Do Until File.Exists(reply) OrElse sw.ElapsedMilliseconds > 10000
            Threading.Thread.Sleep(50)
        Loop
        ' The short pause gives the writer time to finish the file before it is read.
        Threading.Thread.Sleep(100)
        ' With no reply within 10 s the result is empty; the reply file is removed so the next
        ' call starts clean.
        Dim r As String = If(File.Exists(reply), File.ReadAllText(reply), "")
        File.Delete(reply)
        Return r
    End Function

    ''' <summary>Sends one TCP message to the listener and returns what comes back within 3 s.</summary>
    Public Shared Function Tcp(msg As String, Optional port As Integer = 0) As String
        ' The parameter hides the shared Port, hence the qualified name; 0 selects the main
        ' listener.
        Using c As New TcpClient("127.0.0.1", If(port = 0, Service.Port, port))
            c.ReceiveTimeout = 3000
            Dim s = c.GetStream()
            Dim b = Encoding.ASCII.GetBytes(msg)
            s.Write(b, 0, b.Length)
            Dim buf(4095) As Byte
            Try
                ' One Read of up to 4096 bytes; a read timeout after 3 s raises an IOException and
                ' gives an empty string, as does a connection closed with no data.
                Return Encoding.ASCII.GetString(buf, 0, s.Read(buf, 0, buf.Length))
            Catch ex As IOException
                Return ""
            End Try
        End Using
    End Function

    ''' <summary>Calls a private member of a program's own code.</summary>
    Public Shared Function Private_(target As Object, name As String, ParamArray args() As Object) As Object
        ' A Type as the target selects a static member, which is invoked with no instance.
        Dim t As Type = If(TypeOf target Is Type, target, target.GetType())
        Dim m = t.GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static)
        Return m.Invoke(If(TypeOf target Is Type, Nothing, target), args)
    End Function
End Class
