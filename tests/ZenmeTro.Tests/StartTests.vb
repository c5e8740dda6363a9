Imports System.Diagnostics
Imports System.Text
Imports Microsoft.Win32
Imports Newtonsoft.Json.Linq

''' <summary>
''' The program's start: the stand-in Outlook (stubs/OutlookHost/Runner) loads the add-in in a
''' process of its own, as the README's start command does, against the stand-in service.
''' </summary>
Public Class StartTests
    Private Const User As String = "starter@example.com"

    <Fact>
    Public Sub TheAddinStartsAgainstTheServiceRunsItsDaemonsAndItsExitButtonShutsItDown()
        Using key = Registry.CurrentUser.CreateSubKey(Module1.RegistryKeyPath)
            key.SetValue("CR_Domain", StandIn.Url)
            key.SetValue("CR_Token", StandIn.Token)
            key.SetValue("UserName", User)
        End Using
        Dim appData = Path.Combine(StandIn.DataFolder, "appdata-" & Guid.NewGuid().ToString("N"))
        Dim info As New ProcessStartInfo("mono", $"""{Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OutlookRunner.exe")}"" ""{GetType(AddinModule).Assembly.Location}"" {User}") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        info.EnvironmentVariables("XDG_CONFIG_HOME") = appData
        Dim output As New StringBuilder()

        Using outlook = Process.Start(info)
            AddHandler outlook.OutputDataReceived, Sub(s, e)
                                                       SyncLock output
                                                           output.AppendLine(e.Data)
                                                       End SyncLock
                                                   End Sub
            outlook.BeginOutputReadLine()
            ' The settings are fetched after the add-in's delayed start; the email sync daemon
            ' then reports its progress.
            Dim state As JObject = Nothing
            Dim deadline = Date.UtcNow.AddSeconds(90)
            While (state Is Nothing OrElse state("LastProgress").Type = JTokenType.Null) AndAlso Date.UtcNow < deadline AndAlso Not outlook.HasExited
                System.Threading.Thread.Sleep(500)
                state = UserState()
            End While
            outlook.StandardInput.WriteLine("click AdxBackstageFastCommandButtonCustomExit")
            outlook.StandardInput.Flush()
            Dim closed = outlook.WaitForExit(30000)
            If Not closed Then outlook.Kill()
            Assert.True(closed, output.ToString())
            outlook.WaitForExit()

            Assert.Equal(JTokenType.Object, state("LastCheckin").Type)
            Assert.Equal(JTokenType.Object, state("LastProgress").Type)
        End Using
        Assert.Contains("Outlook closed", output.ToString())
        Dim log = File.ReadAllText(Directory.GetFiles(Path.Combine(appData, "ZenmeTro", "Logs"), "20*.log").Single())
        Assert.Contains("Settings updated from the service", log)
        Assert.Contains("Shutdown completed.", log)
    End Sub

    ''' <summary>
    ''' What the stand-in service keeps for the user, once it has a check-in from them.
    ''' </summary>
    Private Shared Function UserState() As JObject
        Try
            Return CType(JObject.Parse(File.ReadAllText(Path.Combine(StandIn.DataFolder, "state.json")))("Users")(User), JObject)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is Newtonsoft.Json.JsonException
            Return Nothing
        End Try
    End Function
End Class
