Imports System.Text.RegularExpressions
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Redemption

''' <summary>
''' Mail jobs through the program's start: the check of a session's first send, received mail, and what
''' the service's answer for a sent mail makes the add-in do.
''' </summary>
Partial Public Class StartTests
    ''' <summary>
    ''' Both texts must match the add-in's log text exactly, character for character.
    ''' SettingsFetched is used as a readiness test and RuleWarning as the heldOn text.
    ''' </summary>
    Private Const SettingsFetched As String = "Settings updated from the service"
    Private Const RuleWarning As String = "Before a rule warning message box is desplayed."

    <Fact>
    Public Sub TheFirstSendOfASessionThatMeetsARuleIsHeld()
        Const user As String = "ruled@example.com"
        ' The rule is appended to rules.json for this user only and is matched by "confidential"
        ' in the subject. WithTenantFile puts the file back after the run. Outlook is ended once
        ' the warning is logged, so the mail must not appear in Sent Items.
        Dim run = StandIn.WithTenantFile("rules.json",
            Sub(rules) CType(rules, JArray).Add(JObject.Parse("{""rule_id"": 901, ""modified"": ""2024-01-01T00:00:00"", ""users"": [""" & user & """], " &
                """message"": ""Confidential mail needs a label."", ""triggers"": {""keywords"": {""activated"": true, ""keywords_type"": ""Any Keywords"", " &
                """keywords"": [""confidential""], ""search_subject"": true}}}")),
            Function() RunOutlook(user, AddressOf RulesSynced, RuleWarning, "send colleague@example.com | Confidential plans | Q3."))

        Assert.Contains("- rule 901, relevant: True", run.Log)
        Assert.Contains(RuleWarning, run.Log)
        Assert.DoesNotContain("+ Sent Items: ""Confidential plans""", run.Output)
    End Sub

    <Fact>
    Public Sub ARuleKeywordWithAPlusSignMeetsTheSubjectAsWritten()
        Const user As String = "plusruled@example.com"
        ' The plus signs of "C++" must be taken as written: the log has to show rule 902 as
        ' relevant to the subject "C++ course", and the send must be held.
        Dim run = StandIn.WithTenantFile("rules.json",
            Sub(rules) CType(rules, JArray).Add(JObject.Parse("{""rule_id"": 902, ""modified"": ""2024-01-01T00:00:00"", ""users"": [""" & user & """], " &
                """message"": ""Course mail needs a label."", ""triggers"": {""keywords"": {""activated"": true, ""keywords_type"": ""Any Keywords"", " &
                """keywords"": [""C++""], ""search_subject"": true}}}")),
            Function() RunOutlook(user, AddressOf RulesSynced, RuleWarning, "send colleague@example.com | C++ course | Q3."))

        Assert.Contains("- rule 902, relevant: True", run.Log)
        Assert.DoesNotContain("+ Sent Items: ""C++ course""", run.Output)
    End Sub

    <Fact>
    Public Sub AReceivedMailIsUploaded()
        Const user As String = "receiver@example.com"
        RunOutlook(user, Function(log) log.Contains(SettingsFetched), "uploaded emails", "receive eve@outside.test | Invoice 7 | Pay now.")

        Dim email = StoredEmails().Single(Function(e) CStr(e("Owner")) = user)("Email")
        Assert.Equal("Invoice 7", CStr(email("subject")))
        Assert.Equal("Inbox", CStr(email("folder")))
        Assert.Matches("^<\w+@outside\.test>$", CStr(email("message_id")))
    End Sub

    <Fact>
    Public Sub SelectingAReceivedItemAsksTheServiceForItsStatus()
        ' "select inbox 1" selects the first Inbox item, the mail just received. Both log lines
        ' must appear: an immediate poll and a fast_poller poll of exactly one email.
        Dim run = RunOutlook("selector@example.com", Function(log) log.Contains(SettingsFetched), "on the fast_poller",
                                        "receive eve@outside.test | Invoice 8 | Pay now.", "select inbox 1")

        Assert.Contains("to status poll for immediate poll", run.Log)
        Assert.Contains("Polled 1 emails on the fast_poller", run.Log)
    End Sub

    <Fact>
    Public Sub ASentMailIsForwardedOrDeletedAsTheTenantsComplianceAndProhibitionSettingsSay()
        ' The add-in acts on every status it polls when it keeps statuses in its local store.
        Dim run = StandIn.WithTenantFile("settings.json",
            Sub(settings)
                ' With keyword "ledger" set to forward and "embargoed" set to delete, the first
                ' send must yield an alert with one attachment. The second must land in Deleted
                ' Items without an alert.
                settings("user_settings")("sqlite_setting") = "Roaming"
                settings("email_actions")("send_compliance_alert")("keywords") = New JArray("ledger")
                settings("email_actions")("send_compliance_alert")("forward_to") = New JArray("compliance@example.com")
                settings("email_actions")("delete_email")("keywords") = New JArray("embargoed")
            End Sub,
            Function() RunOutlook("compliant@example.com", Function(log) log.Contains(SettingsFetched), "Reported email as deleted",
                                             "send colleague@example.com | Ledger totals | Q3.", "send colleague@example.com | Embargoed figures | Q3."))

        Assert.Contains("- Outbox: sent ""Compliance alert: Ledger totals"" from compliant@example.com to compliance@example.com, 1 attachment(s)", run.Output)
        Assert.Contains("+ Deleted Items: ""Embargoed figures""", run.Output)
        Assert.DoesNotContain("Compliance alert: Embargoed figures", run.Output)
    End Sub

    <Fact>
    Public Sub AComplianceAlertOfARuleThatFiresIsSentToItsForwardTo()
        ' The alerts the check saves are sent by the compliance alert daemon, which runs with the background check.
        Const user As String = "tracked@example.com"
        ' The two WithTenantFile calls are nested: settings.json outside, rules.json inside. Both
        ' files are put back, rules first. The check method is written as the enum's integer
        ' value.
        Dim run = StandIn.WithTenantFile("settings.json", Sub(settings) settings("user_settings")("addin_check_method") = CInt(CheckEmailStrategy.RDO_Offline_OOM_Live),
            Function() StandIn.WithTenantFile("rules.json",
                Sub(rules) CType(rules, JArray).Add(JObject.Parse("{""rule_id"": 902, ""modified"": ""2024-01-01T00:00:00"", ""users"": [""" & user & """], ""message"": """", " &
                    """triggers"": {""keywords"": {""activated"": true, ""keywords_type"": ""Any Keywords"", ""keywords"": [""ledger""], ""search_subject"": true}}, " &
                    """compliance_alert_data"": [{""forward_to"": [""compliance@example.com""], ""forward_subject"": ""Ledger mailed""}]}")),
                Function() RunOutlook(user, AddressOf RulesSynced, "Sending Alert Email", "send colleague@example.com | Ledger totals | Q3.")))

        Assert.Contains("- Zenbetra Compliance Alerts: sent ""Ledger mailed"" from " & user & " to compliance@example.com, 1 attachment(s)", run.Output)
    End Sub

    ''' <summary>
    ''' The add-in's API client logged an answered call of the rule sync.
    ''' </summary>
    Private Shared Function RulesSynced(log As String) As Boolean
        ' Gathers the CallId of each logged request to the rule sync path. The result is True only
        ' when some CallId also has a "StatusCode: OK" line, so a request with no answer does not
        ' count.
        Return Regex.Matches(log, "CallId: (\S+), Path: /api_external/sync_down_rules").Cast(Of Match)().Any(Function(m) log.Contains("StatusCode: OK, CallId: " & m.Groups(1).Value))
    End Function

    Friend Shared Function StoredEmails() As IEnumerable(Of JToken)
        ' Returns the value of each property under "Emails" in the service's state.json. Reading
        ' the file can throw IOException; DeletedItemReportTests catches that.
        Return CType(JObject.Parse(File.ReadAllText(Path.Combine(StandIn.DataFolder, "state.json")))("Emails"), JObject).Properties().Select(Function(p) p.Value)
    End Function
End Class

''' <summary>
''' The report of deleted items (ReportItemsDaemon) over the stand-in Outlook in this process: an item the
''' add-in knows by no id (no email id, no headers to hash, no search key) is uploaded again first. Such an
''' item is made here: in the stand-in Outlook, as in Exchange, every message has a search key.
''' </summary>
<Collection("OutlookHost")>
Public Class DeletedItemReportTests
    Private ReadOnly _host As OutlookHostFixture

    Public Sub New(host As OutlookHostFixture)
        _host = host
    End Sub

    <Fact>
    Public Sub ADeletedItemThatHadToBeReUploadedIsReported()
        StandIn.UseStandIn()
        Module1.Settings = JsonConvert.DeserializeObject(Of ZenmeTroAPI.af.API_SettingsOutput)("{""blacklists"": {}}")
        ' The fixture's store is made the add-in's primary store, so the report daemon reads from
        ' the mailbox where this test saves its item.
        AddinModule.PrimaryStoreID = _host.Store.EntryID
        ' What the add-in's start makes: its timers and its upload workers' cache folder.
        If Module1.syncEmailsTimer Is Nothing Then Module1.syncEmailsTimer = New System.Windows.Threading.DispatcherTimer()
        Directory.CreateDirectory(Module1.CacheDataFolderPath)
        Dim mail = _host.Store.GetDefaultFolder(rdoDefaultFolders.olFolderDeletedItems).Items.Add()
        mail.Subject = "deleted before any upload"
        mail.To = "someone@example.com"
        mail.Sender = New RDOAddressEntry("tester", StandIn.User, "SMTP")
        mail.SentOn = Date.Now.AddMinutes(-5)
        mail.Sent = True
        ' An empty search key leaves the item with no id the add-in knows it by. The sender,
        ' SentOn and Sent values make it read as mail that was sent.
        mail.Fields(Consts.PR_SEARCH_KEY) = New Byte() {}
        mail.Save()
        Using stopping As New CancellationTokenSource()
            InternetConnectionWatcher.Initialize(stopping.Token)
            Dim deadline = Date.UtcNow.AddSeconds(30)
            While InternetConnectionWatcher.IsInternetAvailable <> True AndAlso Date.UtcNow < deadline
                Thread.Sleep(100)
            End While
            ' The item is queued before the daemon starts, so its first pass already sees it.
            _host.Addin.DeletionQueue.Enqueue(New DeletedItemsMessageContext(StandIn.User, mail.EntryID))
            Dim daemon As New Thread(AddressOf ReportItemsDaemon.Run) With {.IsBackground = True}
            daemon.Start(stopping.Token)

            ' Reported means a stored email with this subject whose Feedback values include
            ' "deleted". It is polled every 250 ms for up to 60 s.
            Dim reported = Function() StoredEmails().Any(Function(e) CStr(e("Email")("subject")) = mail.Subject AndAlso e("Feedback").Values(Of String)().Contains("deleted"))
            deadline = Date.UtcNow.AddSeconds(60)
            While Not reported() AndAlso Date.UtcNow < deadline
                Thread.Sleep(250)
            End While
            ' Setting the event after cancelling wakes a daemon that waits on it, so it can see
            ' the cancellation. The assertion checks the last poll's outcome again.
            stopping.Cancel()
            _host.Addin.ReportItemsManualEvent.Set()
            Assert.True(reported(), "The deleted item was not reported.")
        End Using
    End Sub

    Private Shared Function StoredEmails() As IEnumerable(Of JToken)
        Try
            ' An IOException while reading state.json yields an empty list instead, so the polling
            ' loop keeps going until the deadline.
            Return StartTests.StoredEmails()
        Catch ex As IOException
            Return Enumerable.Empty(Of JToken)()
        End Try
    End Function
End Class
