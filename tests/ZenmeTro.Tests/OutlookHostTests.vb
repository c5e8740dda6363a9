Imports System.Threading
Imports Newtonsoft.Json
Imports Redemption
Imports Zenbetra.MAPI
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' The add-in over the stand-in Outlook (stubs/OutlookHost): one profile with a primary Exchange
''' mailbox and an open explorer, the add-in module made as Add-in Express makes it, and
''' MAPIManager logged on to the profile as the add-in's start does.
''' </summary>
Public Class OutlookHostFixture
    ''' <summary>
    ''' The primary mailbox that the constructor adds to the profile. NewItem saves every message
    ''' here, and the tests read their results back from this store's folders.
    ''' </summary>
    Public ReadOnly Property Store As RDOExchangeMailboxStore
    Public ReadOnly Property App As Outlook.Application
    Public ReadOnly Property Addin As AddinModule

    ''' <summary>
    ''' xUnit builds one fixture for the "OutlookHost" collection, and every test class in that
    ''' collection shares it. Folders, items and MAPIManager.Context values left by one test are
    ''' therefore still there in later ones. The order matters: the store and current user must be
    ''' in the profile before the Application is made from it, and MAPIManager is initialised last,
    ''' from the namespace's MAPIOBJECT.
    ''' </summary>
    Public Sub New()
        ' The profile name ends in a fresh GUID in "N" form (32 hex digits, no hyphens), so each
        ' fixture gets a name of its own.
        Dim profile As New OutlookHost.MapiProfile("Outlook-" & Guid.NewGuid().ToString("N"))
        _Store = New RDOExchangeMailboxStore(StandIn.User)
        profile.Stores.Add(Store)
        profile.CurrentUser = New RDOAddressEntry("tester", StandIn.User, "EX")
        ' The account takes the profile's own CurrentUser entry, so the account and the profile
        ' report the same user.
        profile.Accounts.Add(New RDOExchangeAccount(StandIn.User, Store) With {.CurrentUser = profile.CurrentUser})
        _App = New Outlook.Application(profile)
        App.Activate(New Outlook.Explorer(App.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)))
        _Addin = New AddinModule With {.HostApplication = App}
        MAPIManager.Initialize(App.GetNamespace("MAPI").MAPIOBJECT, NLog.LogManager.CreateNullLogger(), Thread.CurrentThread.ManagedThreadId)
    End Sub

    ''' <summary>
    ''' A saved message in the folder, opened as Outlook's item.
    ''' </summary>
    Public Function NewItem(folder As rdoDefaultFolders, subject As String) As Object
        ' The message is made and saved through Redemption; Save must come before EntryID is read.
        ' It is then reopened by entry id and store id through the Outlook namespace, so callers
        ' get Outlook's item and not the RDO message.
        Dim mail = Store.GetDefaultFolder(folder).Items.Add()
        mail.Subject = subject
        mail.To = "someone@example.com"
        mail.Save()
        Return App.GetNamespace("MAPI").GetItemFromID(mail.EntryID, Store.EntryID)
    End Function
End Class

''' <summary>
''' Ties the name "OutlookHost" to OutlookHostFixture. Every class marked with
''' Collection("OutlookHost") gets the same instance through its constructor.
''' </summary>
<CollectionDefinition("OutlookHost")>
Public Class OutlookHostCollection
    Implements ICollectionFixture(Of OutlookHostFixture)
End Class

<Collection("OutlookHost")>
Public Class OutlookHostTests
    Private ReadOnly _host As OutlookHostFixture

    Public Sub New(host As OutlookHostFixture)
        _host = host
    End Sub

    <Fact>
    Public Sub AnOutlookItemKeepsTheEmailIdGivenToItsMessage()
        Dim item = _host.NewItem(rdoDefaultFolders.olFolderInbox, "id kept")
        Dim persistence As New COMPersistence()

        ' GetOrSetPersistedEmailData assigns an id when the item has none. The plain read that
        ' follows must return that id and not make a new one. The last assertion reads the id
        ' through RDO from the same item, which checks that it reached the underlying message.
        Dim given = persistence.GetOrSetPersistedEmailData(item).TsEmailId
        Dim read = persistence.GetPersistedEmailData(item).TsEmailId

        Assert.False(String.IsNullOrEmpty(given))
        Assert.Equal(given, read)
        Assert.Equal(given, RDOHelper.GetTsEmailID(MAPIManager.RdoSession.GetRDOObjectFromOutlookObject(item)))
    End Sub

    <Fact>
    Public Sub ASentItemGoesToTheHiddenFolderMarkedForTheOfflineSender()
        ' The folder's ids go into MAPIManager.Context, so the send handler takes this folder as
        ' the offline send folder. Because the fixture is shared, these Context values stay set
        ' for later tests.
        Dim hidden = _host.Store.GetDefaultFolder(rdoDefaultFolders.olFolderDrafts).Folders.Add("Zenbetra Scanning")
        MAPIManager.Context.OfflineSendFolderID = hidden.EntryID
        MAPIManager.Context.OfflineSendStoreID = hidden.StoreID
        Dim item = _host.NewItem(rdoDefaultFolders.olFolderDrafts, "to be checked")
        Dim cancel As Boolean

        ' The test expects the handler to set cancel to True, so Outlook does not send the item.
        ' The item must instead be moved into the hidden folder with the offline-sent marker
        ' property set.
        Helper.HandleItemSend_RDO_OOM(item, cancel)

        Assert.True(cancel)
        Assert.Equal(1, hidden.Items.Count)
        Dim moved As RDOMail = hidden.Items.Item(1)
        Assert.Equal("to be checked", moved.Subject)
        Assert.False(String.IsNullOrEmpty(RDOHelper.GetUserProperty(moved, Consts.UP_OfflineSentItem_Marker)))
    End Sub
    <Fact>
    Public Sub TheOfflineSenderComesBackForAnotherPassPastASubmittedItemLeftInItsFolder()
        ' startUpDone is forced to True for the daemon and saved first, so it can be put back
        ' before the assertion.
        StandIn.UseStandIn()
        Module1.Settings = JsonConvert.DeserializeObject(Of ZenmeTroAPI.af.API_SettingsOutput)("{""addin_check_method"": 1, ""blacklists"": {}}")
        Dim wasStarted = Module1.startUpDone
        Module1.startUpDone = True
        Dim drafts = MAPIManager.RdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderDrafts)
        ' The folder is reused when an earlier test in the shared fixture already made it.
        Dim scanning = If(drafts.Folders.Item("Zenbetra Scanning"), drafts.Folders.Add("Zenbetra Scanning"))
        Dim mail As RDOMail = drafts.Items.Add()
        mail.Subject = "submitted, never marked"
        mail.To = "someone@example.com"
        mail.Send()
        Dim sent = MAPIManager.RdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderSentMail).Items
        ' The newest item in Sent Items has the highest index. It is moved into the scanning
        ' folder without the marker, which leaves a submitted item there for the daemon to meet.
        Dim left = sent.Item(sent.Count).Move(scanning)
        Dim passStarts = AddinModule.CurrentInstance.OfflineSendStartedManualEvent
        Dim passes = 0
        Using stopping As New CancellationTokenSource()
            InternetConnectionWatcher.Initialize(stopping.Token)
            Dim deadline = Date.UtcNow.AddSeconds(30)
            ' Polls every 100 ms until the watcher reports True or 30 s pass. The test goes on
            ' either way.
            While InternetConnectionWatcher.IsInternetAvailable <> True AndAlso Date.UtcNow < deadline
                Thread.Sleep(100)
            End While
            ' A background thread does not keep the test process alive if the Join below times
            ' out.
            Dim daemon As New Thread(AddressOf OfflineSendDaemon.Run) With {.IsBackground = True}
            daemon.Start(stopping.Token)

            ' Each pass of the sender starts by resetting this event.
            For i = 1 To 3
                ' Each round sets the event and polls it every 100 ms for up to 10 s. The round
                ' counts as a pass only if the daemon has reset the event. If the daemon stops
                ' coming back after meeting the left item, the event stays set and passes ends
                ' below 3.
                passStarts.Set()
                deadline = Date.UtcNow.AddSeconds(10)
                While passStarts.WaitOne(0) AndAlso Date.UtcNow < deadline
                    Thread.Sleep(100)
                End While
                If Not passStarts.WaitOne(0) Then passes += 1
            Next
            ' Cancelling alone may not wake a daemon that waits on the event, so the event is set
            ' again before the Join, which waits at most 40 s.
            stopping.Cancel()
            passStarts.Set()
            daemon.Join(TimeSpan.FromSeconds(40))
        End Using
        ' Cleanup comes before the assertion, so a failed assertion does not leave the item or the
        ' startUpDone value behind for later tests.
        left.Delete()
        Module1.startUpDone = wasStarted

        Assert.Equal(3, passes)
    End Sub
    <Fact>
    Public Sub ADaysLogsGoToSupportZipped()
        Dim logs = Path.Combine(Module1.UserFolderPath, "Logs")
        Directory.CreateDirectory(logs)
        Dim log = Path.Combine(logs, "support-test.log")
        File.WriteAllText(log, "a log line")
        Dim sent = _host.Store.GetDefaultFolder(rdoDefaultFolders.olFolderSentMail).Items
        Dim before = sent.Count

        ' The date is given as yyyyMMdd. A single new Sent Items entry is expected, addressed to
        ' the support address and carrying a .zip attachment.
        Module1.emailErrorLogs(Date.Today.ToString("yyyyMMdd"))
        File.Delete(log)

        Assert.Equal(before + 1, sent.Count)
        Dim mail As RDOMail = sent.Item(sent.Count)
        Assert.Equal(Consts.ZenbetraSupportAddress, mail.To)
        Assert.EndsWith(".zip", mail.Attachments.Item(1).FileName)
    End Sub
    <Fact>
    Public Sub AUsersReportGoesToTheTenantsSupportAddressesOnly()
        Dim log = Path.Combine(Module1.UserFolderPath, "Logs", "report-test.log")
        Directory.CreateDirectory(Path.GetDirectoryName(log))
        File.WriteAllText(log, "a log line")
        Dim sent = _host.Store.GetDefaultFolder(rdoDefaultFolders.olFolderSentMail).Items
        Dim before = sent.Count

        ' The support form's report (SubmitSupportReport), with the tenant's support addresses and without.
        Module1.Settings = JsonConvert.DeserializeObject(Of ZenmeTroAPI.af.API_SettingsOutput)("{""support_address"": [""help@tenant.test"", ""desk@tenant.test""]}")
        ' The first report has two tenant addresses and the second has an empty list. Only one
        ' mail may come of the two, which shows that an empty list sends nothing. Its To field
        ' must join the addresses with ";" in the order given.
        Module1.emailErrorLogs(Date.Today, Date.UtcNow, True, "what went wrong")
        Module1.Settings = JsonConvert.DeserializeObject(Of ZenmeTroAPI.af.API_SettingsOutput)("{""support_address"": []}")
        Module1.emailErrorLogs(Date.Today, Date.UtcNow, True, "what went wrong")
        File.Delete(log)

        Assert.Equal(before + 1, sent.Count)
        Assert.Equal("help@tenant.test;desk@tenant.test", sent.Item(sent.Count).To)
    End Sub
    <Fact>
    Public Sub AStatusReplacesATsStatusPropertyThatIsNotText()
        Dim mail As RDOMail = _host.Store.GetDefaultFolder(rdoDefaultFolders.olFolderInbox).Items.Add()
        ' An integer-typed ts-status property with value 5 is already on the message.
        ' AddTsStatusUserProperty must replace it, so the status reads back with Id "status-1".
        mail.UserProperties.Add("ts-status", rdoUserPropertyType.olInteger).Value = 5

        RDOHelper.AddTsStatusUserProperty(mail, New Zenbetra.API.Model.Scribe.V1.Emails.Status.EmailStatus With {.Id = "status-1"})

        Assert.Equal("status-1", RDOHelper.getTsEmailStatus(mail).Id)
    End Sub
    <Fact>
    Public Sub OnlyItemsOutsideDraftsOutboxAndDeletedItemsGetTheDefenderCheck()
        ' Each call makes and saves a new item in the named folder. The check must be False for
        ' Inbox and True for Drafts and Deleted Items.
        Assert.False(COMHelper.IsForbiddenFolder(_host.NewItem(rdoDefaultFolders.olFolderInbox, "inbox item")))
        Assert.True(COMHelper.IsForbiddenFolder(_host.NewItem(rdoDefaultFolders.olFolderDrafts, "draft item")))
        Assert.True(COMHelper.IsForbiddenFolder(_host.NewItem(rdoDefaultFolders.olFolderDeletedItems, "deleted item")))
    End Sub
    <Fact>
    Public Sub AProhibitedMailIsDeletedAlsoWhenTheTrayIconIsDisabled()
        Dim mail As RDOMail = _host.Store.GetDefaultFolder(rdoDefaultFolders.olFolderInbox).Items.Add()
        mail.Subject = "prohibited mail"
        mail.Save()
        ' CR_DisableIcon and the UI context are set before the actions run. CR_DisableIcon is
        ' cleared straight after the call, before the assertions, so a failure does not leave it
        ' set.
        Module1.CR_DisableIcon = "true"
        Zenbetra.Common.Windows.WindowsAPIManager.UIContext.Initialize()

        Dim actions = JsonConvert.DeserializeObject(Of List(Of Zenbetra.API.Model.Scribe.V1.Emails.Status.TriggerAction))("[{""action"": ""delete_email"", ""delete_method"": ""trash""}]")
        ' .Result blocks until the task ends. An empty list back means the one delete_email action
        ' was handled, and the newest item in Deleted Items must be this mail.
        Dim left = AddinModule.HandleTriggerActionsAsync(actions, mail).Result
        Module1.CR_DisableIcon = String.Empty

        Assert.Empty(left)
        Dim deleted = _host.Store.GetDefaultFolder(rdoDefaultFolders.olFolderDeletedItems).Items
        Assert.Equal("prohibited mail", deleted.Item(deleted.Count).Subject)
    End Sub
End Class
