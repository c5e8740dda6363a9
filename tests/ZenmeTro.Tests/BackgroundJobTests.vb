Imports Redemption

''' <summary>
''' The add-in's background jobs, in Outlook's runs (stubs/OutlookHost/Runner) against the stand-in
''' service where they run there: statuses kept in the local store, checked mail uploaded, statistics.
''' </summary>
Public Class BackgroundJobTests

    <Fact>
    Public Sub WithTheLocalStoreOnAReceivedMailsStatusIsStoredThere()
        Const user As String = "keeper@example.com"
        StandIn.UseStandIn()
        Dim db = Path.Combine(StartTests.AppDataOf(user), Consts.ApplicationDataAddinFolderName, "DB")
        ' The lambda sets user_settings.sqlite_setting to "Local" in the tenant's settings.json
        ' for this run. The run receives one mail, waits 15 and then quits.
        StandIn.WithTenantFile("settings.json", Sub(s) s("user_settings")("sqlite_setting") = "Local",
                               Function() StartTests.RunOutlook(user, Function(log) log.Contains("Settings updated from the service"), Nothing,
                                                                "receive eve@example.org | Invoice | pay now", "wait 15", "quit"))

        Using store As New SQLite.SQLiteConnection(Directory.GetFiles(db, "*.dat").Single())
            ' The query takes any row whose ts_status is not empty. The stored value is expected
            ' to be JSON with a "status" key.
            Assert.Contains("""status"":", store.ExecuteScalar(Of String)("select ts_status from email where ts_status <> '' limit 1"))
        End Using
    End Sub

    <Fact>
    Public Sub ACheckedMailIsStoredOnceAtTheService()
        ' The service stores each mail once, whether the check uploaded it too or not.
        StartTests.RunOutlook("checked@example.com", Function(log) log.Contains("Settings updated from the service"), Nothing,
                              "send someone@example.com | Unchecked | one", "send someone@example.com | Checked | two", "wait 15", "quit")

        ' Only this user's uploads are kept; the subject is read from the stored Email object.
        Dim subjects = StartTests.StoredEmails().Where(Function(e) e("Owner").ToString() = "checked@example.com").Select(Function(e) e("Email")("subject").ToString()).ToList()
        ' The subjects are sorted so that upload order does not matter. Because the match is
        ' exact, a duplicate upload of "Checked" would make the test fail.
        Assert.Equal({"Checked", "Unchecked"}, subjects.OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub StatisticsAreLoggedEachIntervalTheServiceSets()
        Const user As String = "counted@example.com"
        StandIn.UseStandIn()
        Dim statistics = Path.Combine(StartTests.AppDataOf(user), Consts.ApplicationDataAddinFolderName, "Logs")
        ' Counts "- dynamic -" markers across all statistics_*.log files. Split gives one piece
        ' more than the number of markers, so a file with two markers gives 3 pieces and counts 2.
        ' Before the folder exists, the count is 0.
        Dim rounds = Function() If(Directory.Exists(statistics), Directory.GetFiles(statistics, "statistics_*.log").Sum(Function(f) File.ReadAllText(f).Split({"- dynamic -"}, StringSplitOptions.None).Length - 1), 0)
        ' stats_log_interval is set to 500, and the run is given the condition that at least three
        ' rounds have been logged before it quits.
        StandIn.WithTenantFile("settings.json", Sub(s) s("user_settings")("stats_log_interval") = 500,
                               Function() StartTests.RunOutlook(user, Function(log) rounds() >= 3, Nothing, "quit"))

        ' The upper bound of Integer.MaxValue turns this into an "at least 3" check.
        Assert.InRange(rounds(), 3, Integer.MaxValue)
    End Sub

End Class

''' <summary>
''' The xUnit collection gives every test class in it the same OutlookHostFixture instance and runs
''' those classes one after another, not in parallel.
''' </summary>
<Collection("OutlookHost")>
Public Class ComplianceAlertTests
    Private ReadOnly _host As OutlookHostFixture

    Public Sub New(host As OutlookHostFixture)
        _host = host
    End Sub

    <Fact>
    Public Sub ASavedComplianceAlertIsSentWithTheUsersAnswer()
        StandIn.UseStandIn()
        ' Settings.CheckMethod is shared state. It is saved here and restored in the Finally block
        ' so other tests see the original value.
        Dim checkMethod = Settings.CheckMethod
        Settings.CheckMethod = CheckEmailStrategy.RDO_Offline_OOM_Live
        Try
            Dim mail = _host.Store.GetDefaultFolder(rdoDefaultFolders.olFolderSentMail).Items.Add()
            mail.Subject = "Figures"
            mail.Save()
            ' The alert is saved with the answer "yes" and carries the forward address and subject
            ' that the sent alert is checked against below.
            RDOHelper.SaveComplianceAlert(mail, "yes", "warning", New ZenmeTroAPI.af.checkEmailBus With {.username = StandIn.User},
                                          New ZenmeTroAPI.af.ComplianceAlert With {.forward_to = New List(Of String) From {"compliance@example.com"}, .forward_subject = "Alert: Figures"})
            Using cancelled As New System.Threading.CancellationTokenSource()
                cancelled.Cancel()
                ' The daemon's Run is entered with cancellation already requested; the sending is
                ' then driven by the direct SendSavedAlerts call.
                ComplianceAlertDaemon.Run(cancelled.Token)
            End Using
            ' Sent, the alert leaves the folder it was made in (it is not kept).
            Dim sent As New List(Of RDOMail)
            ' Every mail removed from the hidden compliance-alert folder under Drafts is
            ' collected, so a sent alert shows up in this list.
            AddHandler _host.Store.GetDefaultFolder(rdoDefaultFolders.olFolderDrafts).Folders.Item(Consts.HiddenFolderNameForComplianceAlerts).MessageRemoved, AddressOf sent.Add

            ComplianceAlertDaemon.SendSavedAlerts()

            ' Assert.Single requires exactly one removal. The alert must be submitted and must
            ' carry the forward subject, the answer in upper case and one attachment.
            Dim alert = Assert.Single(sent)
            Assert.True(alert.Submitted)
            Assert.Equal("Alert: Figures", alert.Subject)
            Assert.Contains("User response: YES", alert.HTMLBody)
            Assert.Equal(1, alert.Attachments.Count)
            ' No files may remain in the daemon's alerts folder after sending.
            Assert.Empty(Directory.GetFiles(ComplianceAlertDaemon.AlertsFolder))
        Finally
            Settings.CheckMethod = checkMethod
        End Try
    End Sub
End Class
