Imports System.Diagnostics
Imports System.Text
Imports Microsoft.Win32
Imports Newtonsoft.Json.Linq

''' <summary>
''' The program's start: the stand-in Outlook (stubs/OutlookHost/Runner) loads the add-in in a
''' process of its own, as the README's start command does, against the stand-in service.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub TheAddinStartsAgainstTheServiceRunsItsDaemonsAndItsExitButtonShutsItDown()
        ' The settings are fetched after the add-in's delayed start; the email sync daemon then
        ' reports its progress.
        Dim state As JObject = Nothing
        Dim run = RunOutlook("starter@example.com", Function(log)
                                                        state = UserState("starter@example.com")
                                                        Return state IsNot Nothing AndAlso state("LastProgress").Type <> JTokenType.Null
                                                    End Function, Nothing, "click AdxBackstageFastCommandButtonCustomExit")

        Assert.Equal(JTokenType.Object, state("LastCheckin").Type)
        Assert.Equal(JTokenType.Object, state("LastProgress").Type)
        Assert.Contains("Settings updated from the service", run.Log)
        Assert.Contains("Set exchange store, value: starter@example.com", run.Log)
        Assert.Contains("Shutdown completed.", run.Log)
    End Sub

    <Fact>
    Public Sub ASentMailIsCheckedOverItsMessageAndLandsInSentItemsUnlessTheServiceWarns()
        ' Mail is checked once the add-in has its settings (its products) from the service. Mail to
        ' an outside address stays unsent while the service's warning waits for the user's answer.
        Dim run = RunOutlook("sender@example.com", Function(log) log.Contains("Settings updated from the service"), RuleWarning,
                             "send someone@example.com | Quarterly numbers | See attached.", "send partner@outside.test | Offer | Our terms.")

        Assert.Contains("+ Sent Items: ""Quarterly numbers"" from sender@example.com to someone@example.com", run.Output)
        Assert.Contains("calling callCheckEmail", run.Log)
        Assert.DoesNotContain("ItemSend: The live check fails.", run.Log)
        Assert.Contains("This email goes outside your organisation: partner@outside.test", run.Log)
        Assert.Contains(RuleWarning, run.Log)
        Assert.DoesNotContain("+ Sent Items: ""Offer""", run.Output)
    End Sub

    ''' <summary>
    ''' Starts Outlook with the add-in for the user, types the commands once ready holds for the add-in's log so far (it
    ''' fails when that takes more than 180 s), and
    ''' gives what Outlook printed and what the add-in logged until Outlook closed, or, with heldOn, until the
    ''' add-in logged heldOn (a window of the add-in's holding Outlook), when Outlook is ended.
    ''' </summary>
    Friend Shared Function RunOutlook(user As String, ready As Func(Of String, Boolean), heldOn As String, ParamArray commands As String()) As (Output As String, Log As String)
        Return RunOutlook(user, ready, heldOn, New Dictionary(Of String, String), commands)
    End Function

    ''' <summary>
    ''' As above, with these variables in Outlook's environment.
    ''' </summary>
    Private Shared Function RunOutlook(user As String, ready As Func(Of String, Boolean), heldOn As String, environment As IDictionary(Of String, String), ParamArray commands As String()) As (Output As String, Log As String)
        Using key = Registry.CurrentUser.CreateSubKey(Module1.RegistryKeyPath)
            key.SetValue("CR_Domain", StandIn.Url)
            key.SetValue("CR_Token", StandIn.Token)
            key.SetValue("UserName", user)
        End Using
        Dim appData = AppDataOf(user)
        ' The add-in's local store folder, as the start command makes it.
        Directory.CreateDirectory(Path.Combine(appData, Consts.ApplicationDataAddinFolderName, "DB"))
        Dim info As New ProcessStartInfo("mono", $"""{Path.Combine(Path.GetDirectoryName(GetType(StartTests).Assembly.Location), "OutlookRunner.exe")}"" ""{GetType(AddinModule).Assembly.Location}"" {user}") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        info.EnvironmentVariables("XDG_CONFIG_HOME") = appData
        For Each variable In environment
            info.EnvironmentVariables(variable.Key) = variable.Value
        Next
        Dim output As New StringBuilder()

        Using outlook = Process.Start(info)
            AddHandler outlook.OutputDataReceived, Sub(s, e)
                                                       SyncLock output
                                                           output.AppendLine(e.Data)
                                                       End SyncLock
                                                   End Sub
            outlook.BeginOutputReadLine()
            Dim deadline = Date.UtcNow.AddSeconds(180)
            Dim isReady = ready(AddinLog(appData))
            While Not isReady AndAlso Date.UtcNow < deadline AndAlso Not outlook.HasExited
                System.Threading.Thread.Sleep(250)
                isReady = ready(AddinLog(appData))
            End While
            If Not isReady AndAlso Not outlook.HasExited Then outlook.Kill()
            Assert.True(isReady, "Not ready. Outlook printed: " & output.ToString() & vbLf & "The add-in logged: " & AddinLog(appData))
            For Each line As String In commands
                outlook.StandardInput.WriteLine(line)
            Next
            outlook.StandardInput.Flush()
            If heldOn Is Nothing Then
                Dim closed = outlook.WaitForExit(120000)
                If Not closed Then outlook.Kill()
                Assert.True(closed, output.ToString())
            Else
                deadline = Date.UtcNow.AddSeconds(120)
                While Not AddinLog(appData).Contains(heldOn) AndAlso Date.UtcNow < deadline AndAlso Not outlook.HasExited
                    System.Threading.Thread.Sleep(250)
                End While
                If Not outlook.HasExited Then outlook.Kill()
            End If
            outlook.WaitForExit()
        End Using
        If heldOn Is Nothing Then Assert.Contains("Outlook closed", output.ToString())
        Return (output.ToString(), AddinLog(appData))
    End Function

    ''' <summary>
    ''' The user's application data folder in Outlook's runs (the add-in's folders, logs and store).
    ''' </summary>
    Friend Shared Function AppDataOf(user As String) As String
        Return Path.Combine(StandIn.DataFolder, "appdata-" & user)
    End Function

    Private Shared Function AddinLog(appData As String) As String
        Dim logs = Path.Combine(appData, "ZenmeTro", "Logs")
        Return If(Directory.Exists(logs), String.Concat(Directory.GetFiles(logs, "20*.log").Select(AddressOf File.ReadAllText)), String.Empty)
    End Function

    ''' <summary>
    ''' What the stand-in service keeps for the user, once it has a check-in from them.
    ''' </summary>
    Friend Shared Function UserState(user As String) As JObject
        Try
            Return CType(JObject.Parse(File.ReadAllText(Path.Combine(StandIn.DataFolder, "state.json")))("Users")(user), JObject)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is Newtonsoft.Json.JsonException
            Return Nothing
        End Try
    End Function
End Class
