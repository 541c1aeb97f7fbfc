Imports System.IO
Imports System.Threading
Imports System.Net
Imports System.Text
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Data.OleDb

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class NetworkFR
    Inherits System.ServiceProcess.ServiceBase

    Private components As System.ComponentModel.IContainer
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Public _comObject As Object
    Public main_pot As SynchronizationContext
    ''' <summary>
    ''' 43721 is used whenever the registry value below is missing or not a number.
    ''' </summary>
    Public port As Integer = 43721

    Public Sub New()
        InitializeComponent()
    End Sub

    'UserService переопределяет метод Dispose для очистки списка компонентов.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' Главная точка входа для процесса
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' В одном процессе можно запустить несколько служб Windows NT.
        ' Для добавления службы в процесс, измените следующую строку на
        ' создание второго объекта службы. Например,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New NetworkFR}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        '
        'NetworkFR
        '
        Me.ServiceName = "NetworkFRservice"
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        main_pot = SynchronizationContext.Current
        Try
            ' If creation fails, Me.Stop only requests the stop. OnStart still goes on to read the
            ' port and start the worker.
            _comObject = CreateObject("FrontolDriver.Main")
        Catch ex As Exception
            Dim EventSourceName As String = "NetworkFR"
            Dim LogName As String = "Application"
            Dim message As String = "Frontol Library registration error: " + ex.ToString
            ' Creating an event source needs administrative rights. WriteEntry uses event ID 2
            ' here, while Server.WriteLog is called with 1 for a listener failure.
            If Not System.Diagnostics.EventLog.SourceExists(EventSourceName) Then
                System.Diagnostics.EventLog.CreateEventSource(EventSourceName, LogName)
            End If
            System.Diagnostics.EventLog.WriteEntry(EventSourceName, message, EventLogEntryType.Warning, 2)
            Me.Stop()
        End Try
        Try
            ' The value is read from the current user's hive of the account the service runs as.
            ' If the value is absent, the default "Undefined" makes CType throw, and the empty
            ' Catch keeps 43721. A value of "8080" gives port 8080.
            Dim KeyValue As String = CStr(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Frontol6Development\WatcherFZ", "ApplicationPath", "Undefined"))
            port = CType(KeyValue, Integer)
        Catch
        End Try

        ' The worker runs the Server constructor off the service's start thread, so OnStart can
        ' return. The argument 2000 reaches e.Argument, which HandleDoWork does not read.
        BackgroundWorker1.RunWorkerAsync(2000)

    End Sub

    Private Sub HandleDoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        ' The Server constructor loops forever once its listener starts, so this DoWork returns
        ' only if the listener fails to start.
        Dim Server As New Server(port, Me)
    End Sub

    Protected Overrides Sub OnStop()

    End Sub

    Class Server
        Dim _listener As System.Net.HttpListener
        Dim _host As Object
        Sub New(ByVal Port As Integer, ByVal host As Object)

            Try
                _host = host
                _listener = New System.Net.HttpListener
                ' "*" binds every host name on the port. HttpListener needs a URL reservation or
                ' administrative rights for such a prefix, or Start throws and the service is
                ' stopped.
                _listener.Prefixes.Add("http://*:" & Port.ToString & "/")
                _listener.Start()
            Catch ex As Exception
                WriteLog("Frontol Library registration error: " & ex.ToString, 1)
                _host.Stop()
                Exit Sub
            End Try

            ' Requests are served one at a time on this thread. ClientThread builds the Client
            ' synchronously, so a slow device command delays every later request. Any exception is
            ' swallowed and the loop waits for the next request.
            While True
                Try
                    Dim Context As System.Net.HttpListenerContext = _listener.GetContext
                    ClientThread(Context)
                Catch

                End Try
            End While

        End Sub
        Sub ClientThread(ByVal StateInfo As Object)
            ' StateInfo is converted implicitly to HttpListenerContext by the Client constructor,
            ' which reads the request and writes the reply itself.
            Dim client As New Client(StateInfo, _host)
        End Sub
        Sub WriteLog(ByVal text As String, ByVal code As Integer)

            Dim EventSourceName As String = "NetworkFR"
            Dim LogName As String = "Application"
            If Not System.Diagnostics.EventLog.SourceExists(EventSourceName) Then
                System.Diagnostics.EventLog.CreateEventSource(EventSourceName, LogName)
            End If
            System.Diagnostics.EventLog.WriteEntry(EventSourceName, text, EventLogEntryType.Warning, code)

        End Sub
    End Class

    Partial Class Client

        ''' <summary>
        ''' A new Client is built for each request, so these defaults apply afresh every time. Kind
        ''' stays "" unless the root has a Kind attribute, and with an empty Kind no command branch
        ''' matches.
        ''' </summary>
        Dim Id As Integer = 0
        Dim Name As String = "ERROR"
        Dim Kind As String = ""
        Dim Amount As Double = 0
        Dim Label As String = ""
        Dim Offset As Double = 0
        Dim Threshold As Double = 0
        Dim Margin As Double = 0
        Dim Tolerance As Double = 0
        Dim Description As String = ""
        Dim Status As String = ""
        Dim Note As String = ""
        Dim _defaultMessage As String = "error"
        WithEvents netStat As New Process
        Dim _itemCount As Integer
        Dim _isProcessing As Boolean
        Public Event Exited As EventHandler
        Dim _ownerForm As Object
        Dim _outputText As String
        Dim _comApplication As Object

        Public Sub New(ByVal context As System.Net.HttpListenerContext, ByVal host As Object)

            Dim SearchResult As String = "OK"
            Dim reqField As System.Net.HttpListenerRequest

            Dim body As System.IO.Stream
            Dim datas() As Byte
            Dim streamWriter As System.IO.Stream
            Dim streamReader As System.IO.StreamReader
            Dim nam As String
            Dim rep As DataTable

            Try

                reqField = context.Request
                body = reqField.InputStream
                ' The body is always decoded as UTF-8, whatever encoding the request declares.
                streamReader = New System.IO.StreamReader(body, System.Text.Encoding.UTF8)
                nam = streamReader.ReadToEnd
                body.Close()
                streamReader.Close()
                rep = XMLtoDataTable(nam)

                If Status = "" Then

                    ' Every branch needs at least one row element, so a request with only root
                    ' attributes answers "OK". The kinds are tested with separate If blocks, not
                    ' ElseIf, so a kind may run two commands. For example, CASHREQUEST,
                    ' SERVICEDEPOSIT and SERVICEWITHDRAWAL run PrintCheck and then KKMCommand, and
                    ' the reply is KKMCommand's result.
                    If rep.Rows.Count > 0 And Kind = "ERROR" Then
                        SearchResult = PrintDG(rep)

                    End If
                    If rep.Rows.Count > 0 And (Kind = "CASHREQUEST" Or Kind = "MARKREQUEST" Or Kind = "REPREQUEST" Or Kind = "CASHADD" Or Kind = "SERVICEDEPOSIT" Or Kind = "SERVICEWITHDRAWAL") Then
                        SearchResult = PrintCheck(rep)
                    End If
                    If rep.Rows.Count > 0 And Kind = "GETSTATUS" Then
                        SearchResult = KKMState()
                    End If
                    If rep.Rows.Count > 0 And (Kind = "GET_SUMINCASH" Or Kind = "SERVICEDEPOSIT" Or Kind = "SERVICEWITHDRAWAL" Or Kind = "CASHREQUEST") Then
                        SearchResult = KKMCommand()
                    End If
                    If rep.Rows.Count > 0 And (Kind = "X" Or Kind = "ZREPORT" Or Kind = "READKL" Or Kind = "RETURNREPORT" Or Kind = "BALREPORT") Then
                        SearchResult = KKMReport()
                    End If
                    If rep.Rows.Count > 0 And Kind = "FRStart" Then
                        SearchResult = FRCommandStart()
                    End If
                    If SearchResult = "UNKNOWN SEQUENCE" Then
                        SearchResult = "UNKNOWN COMMAND"
                    End If
                Else
                    SearchResult = Status

                End If


                Dim response As System.Net.HttpListenerResponse
                response = context.Response

                datas = System.Text.Encoding.UTF8.GetBytes(SearchResult)
                ' The length is set before the body is written. Closing the output stream then
                ' completes the response.
                response.ContentLength64 = datas.Length
                streamWriter = response.OutputStream
                streamWriter.Write(datas, 0, datas.Length)
                streamWriter.Close()

            Catch ex As Exception
                ' Error replies start with "!", as the command results do. The text is
                ' transliterated into ASCII characters before it is UTF-8 encoded.
                datas = System.Text.Encoding.UTF8.GetBytes("!" & Translit(ex.ToString))
                context.Response.OutputStream.Write(datas, 0, datas.Length)
                context.Response.Close()
            End Try

        End Sub

    End Class
End Class
