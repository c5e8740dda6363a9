Imports System.Threading
Imports Newtonsoft.Json
Imports Redemption
Imports Zenbetra.MAPI

''' <summary>
''' The email sync: the MAPI table scan finds mail not yet marked with the sync count, the upload
''' worker uploads it to the service and marks it, so the next scan leaves it out.
''' </summary>
<Collection("OutlookHost")>
Public Class SyncMarkTests
    ''' <summary>
    ''' Collection fixture shared by every test in the "OutlookHost" collection; its Store is the
    ''' message store these tests read and write.
    ''' </summary>
    Private ReadOnly _host As OutlookHostFixture

    ''' <summary>
    ''' xUnit hands the collection fixture in through the constructor.
    ''' </summary>
    Public Sub New(host As OutlookHostFixture)
        _host = host
    End Sub

    <Fact>
    Public Sub UploadedMailIsMarkedSoTheNextScanSkipsIt()
        StandIn.UseStandIn()
        ' Settings are global; sync_count 2 is the count the mark must carry, and the scan below
        ' is also called with 2 as its last argument.
        Module1.Settings = JsonConvert.DeserializeObject(Of ZenmeTroAPI.af.API_SettingsOutput)("{""use_new_upload_queuing"": true, ""sync_count"": 2, ""blacklists"": {}}")
        AddinModule.PrimaryStoreID = _host.Store.EntryID
        ' The timer is only created when no earlier test left one, so an existing timer is kept.
        If Module1.syncEmailsTimer Is Nothing Then Module1.syncEmailsTimer = New System.Windows.Threading.DispatcherTimer()
        Dim inbox = _host.Store.GetDefaultFolder(rdoDefaultFolders.olFolderInbox)
        ' Builds a received-looking mail (sender, past send and receive times, Sent set) and saves
        ' it so it has an EntryID.
        Dim mail = inbox.Items.Add()
        mail.Subject = "synced once"
        mail.Sender = New RDOAddressEntry("tester", StandIn.User, "SMTP")
        mail.SentOn = Date.Now.AddMinutes(-5)
        mail.ReceivedTime = Date.Now.AddMinutes(-4)
        mail.Sent = True
        mail.Save()
        ' Wrapped in a function so each call rescans the store instead of reusing an earlier
        ' result; only the keys are kept, for comparing with mail.EntryID.
        Dim scan = Function() MAPIManager.RunInboxSync(_host.Store.EntryID, New List(Of String), New List(Of String), Date.Now.AddYears(-1), "restriction", Nothing, True, 2).Select(Function(found) found.Key).ToList()
        ' The fresh mail must be found first, so its absence at the end can only come from the
        ' upload.
        Assert.Contains(mail.EntryID, scan())

        Dim worker As New SendReceiveEmailWorker(True)
        ' Clears anything queued by earlier tests so only this mail is processed.
        worker.ClearQueues()
        worker.UploadQueue.Enqueue(New EmailUploadMessageContext(mail.EntryID, False))
        worker.ProcessQueue(worker.UploadQueue, CancellationToken.None)
        worker.ProcessQueue(worker.UploadQueue, CancellationToken.None)

        ' The mark is a user property holding the count as text, here "2" from sync_count.
        Assert.Equal("2", RDOHelper.GetUserProperty(mail, Consts.SYNC_COUNT_PROPERTY_NAME))
        Assert.DoesNotContain(mail.EntryID, scan())
    End Sub

    <Fact>
    Public Sub AnUploadCarriesNoAttachmentBytesAlsoAfterAMailWithoutATimestamp()
        StandIn.UseStandIn()
        Module1.Settings = JsonConvert.DeserializeObject(Of ZenmeTroAPI.af.API_SettingsOutput)("{""use_new_upload_queuing"": true}")
        If Module1.syncEmailsTimer Is Nothing Then Module1.syncEmailsTimer = New System.Windows.Threading.DispatcherTimer()
        Dim emails = {Date.MinValue, Date.Now}.Select(Function(sent, n) New ZenmeTroAPI.af.emailData With {
            .ts_email_id = Guid.NewGuid().ToString(), .message_id = $"<{n}@example.com>", .timestamp = sent,
            .attachments = New List(Of ZenmeTroAPI.af.attachment) From {New ZenmeTroAPI.af.attachment With {.name = "plans.txt", .bytes = Text.Encoding.ASCII.GetBytes("Project Falcon")}}}).ToList()

        ' A new list is passed in; the assertion reads the attachments back through the original
        ' list.
        Syncing.uploadEmails(emails.ToList(), New ZenmeTroAPI.af.badEmails, New ZenmeTroAPI.af, "restriction")

        ' Both attachments must end up with no bytes, including the one after the Date.MinValue
        ' email.
        Assert.All(emails, Sub(email) Assert.Empty(email.attachments.Single().bytes))
    End Sub

    <Fact>
    Public Sub AFolderOnTheBlacklistIsLeftOutWhateverTheCaseOfTheEntry()
        ' The entry is capitalised while the folder name checked below is lower case.
        Module1.Settings = JsonConvert.DeserializeObject(Of ZenmeTroAPI.af.API_SettingsOutput)("{""blacklists"": {""folders"": [""Secret""]}}")

        ' Lower case "secret" still matches "Secret", and an unlisted folder is not ignored.
        Assert.True(ICSSyncing.is_ignoreFolder("secret"))
        Assert.False(ICSSyncing.is_ignoreFolder("projects"))
    End Sub
End Class
