Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' Starts stubs/ServiceStandIn (the service the add-in calls) once for the test run, on a free
''' port of 127.0.0.1, and points the add-in's settings at it.
''' </summary>
Public Module StandIn
    Public Const Token As String = "local-token"
    Public Const User As String = "tester@example.com"

    Private ReadOnly _url As New Lazy(Of String)(AddressOf Start, LazyThreadSafetyMode.ExecutionAndPublication)
    Private _process As Process

    Public ReadOnly Property Url As String
        Get
            Return _url.Value
        End Get
    End Property

    Public Property DataFolder As String

    ''' <summary>
    ''' Sets the add-in's globals as get_registry_settings would for this stand-in. The add-in's
    ''' API client keeps the token it was made with, so it is made here, with the right one.
    ''' </summary>
    Public Sub UseStandIn()
        Module1.CR_Domain = Url
        Module1.CR_Token = Token
        Module1.UserName = User
        Assert.NotNull(AddinModule.ZenbetraWebClient)
    End Sub

    ''' <summary>
    ''' Runs the test with the stand-in's tenant file (settings.json or rules.json) as edit leaves it, and puts
    ''' the file back afterwards.
    ''' </summary>
    Public Function WithTenantFile(Of T)(name As String, edit As Action(Of JToken), test As Func(Of T)) As T
        ' The stand-in writes its tenant files at its first call.
        Using client As New WebClient With {.Proxy = Nothing}
            client.Headers("X-Api-Token") = Token
            client.UploadString(Url & "telemetry/v1/addin_log", "{}")
        End Using
        Dim file = Path.Combine(DataFolder, name)
        Dim original = IO.File.ReadAllText(file)
        Dim content = JToken.Parse(original)
        edit(content)
        IO.File.WriteAllText(file, content.ToString())
        Try
            Return test()
        Finally
            IO.File.WriteAllText(file, original)
        End Try
    End Function

    Private Function Start() As String
        Environment.SetEnvironmentVariable("no_proxy", "127.0.0.1,localhost")
        Environment.SetEnvironmentVariable("NO_PROXY", "127.0.0.1,localhost")
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        DataFolder = Path.Combine(Path.GetTempPath(), "zenmetro-standin-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(DataFolder)
        Dim exe = Path.Combine(Path.GetDirectoryName(GetType(StandIn).Assembly.Location), "ServiceStandIn.exe")
        _process = Process.Start(New ProcessStartInfo("mono", $"""{exe}"" {port} ""{DataFolder}"" {Process.GetCurrentProcess().Id}") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .RedirectStandardInput = True})
        _process.BeginOutputReadLine()
        _process.BeginErrorReadLine()
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub(s, e) [Stop]()
        Dim address = $"http://127.0.0.1:{port}/"
        Dim deadline = Date.UtcNow.AddSeconds(30)
        Do
            Try
                Dim request = CType(WebRequest.Create(address), HttpWebRequest)
                request.Proxy = Nothing
                request.Timeout = 2000
                Using response = request.GetResponse()
                    Return address
                End Using
            Catch ex As WebException When Date.UtcNow < deadline AndAlso Not _process.HasExited
                Thread.Sleep(100)
            End Try
        Loop
    End Function

    Private Sub [Stop]()
        Try
            If Not _process.HasExited Then _process.Kill()
            Directory.Delete(DataFolder, True)
        Catch ex As Exception
        End Try
    End Sub
End Module
