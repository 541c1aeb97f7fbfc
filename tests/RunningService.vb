Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Microsoft.Win32

''' <summary>
''' NetworkFRservice started as the README starts it (stubs/Net, mono-service), on a free port
''' and with a tape of its own; stopped again on Dispose.
''' </summary>
Public Class RunningService
    Implements IDisposable

    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    Public Shared ReadOnly Lock As String = Path.Combine(Path.GetTempPath(), "NetworkFR.tests.lock")
    Public ReadOnly Port As Integer
    Public ReadOnly Tape As String = Path.GetTempFileName()
    ' OnStart reads the port here; what was there before is put back on Dispose.
    ReadOnly watcher As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Frontol6Development\WatcherFZ")
    ReadOnly previousPort As Object = watcher.GetValue("ApplicationPath")

    Shared Sub New()
        ' FRsetting finds the Net command on PATH, as the README starts it.
        Environment.SetEnvironmentVariable("PATH", Path.Combine(Root, "stubs") & ":" & Environment.GetEnvironmentVariable("PATH"))
        Environment.SetEnvironmentVariable("NETWORKFR_LOCK", Lock)
    End Sub

    Public Sub New()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        watcher.SetValue("ApplicationPath", Port.ToString)
        watcher.Flush()
        Environment.SetEnvironmentVariable("DRVFR_TAPE", Tape)
        Net("Start")
        WaitUntilAnswering()
    End Sub

    ''' <summary>mono-service starts the service in the background: this waits for its port.</summary>
    Public Sub WaitUntilAnswering()
        Dim deadline As Date = Now.AddSeconds(30)
        Do
            Try
                Using client As New TcpClient("127.0.0.1", Port)
                End Using
                Exit Do
            Catch ex As SocketException When Now < deadline
                Threading.Thread.Sleep(200)
            End Try
        Loop
    End Sub

    Public Shared Sub Net(ByVal command As String)
        Using p As Process = Process.Start("Net", command & " NetworkFR")
            p.WaitForExit()
        End Using
    End Sub

    Public Function Post(ByVal body As String) As String
        Using client As New WebClient With {.Encoding = Text.Encoding.UTF8}
            Return client.UploadString("http://127.0.0.1:" & Port.ToString & "/", body)
        End Using
    End Function

    Public Function LastPrinted() As String
        Return File.ReadAllLines(Tape).LastOrDefault()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Net("Stop")
        File.Delete(Tape)
        If previousPort Is Nothing Then watcher.DeleteValue("ApplicationPath") Else watcher.SetValue("ApplicationPath", previousPort)
        watcher.Close()
    End Sub
End Class
