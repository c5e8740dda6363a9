Imports Redemption
Imports Zenbetra.MAPI

''' <summary>
''' Mail that the user's server rules move away is synced from the rules' target folders: the
''' add-in reads each target (Syncing.get_redirect_folders, a module of the add-in's own) as the
''' source key that the folder synchronizer reports for that folder, which ICS keys folders by.
''' </summary>
<Collection("OutlookHost")>
Public Class RedirectFolderTests
    Private ReadOnly _host As OutlookHostFixture

    Public Sub New(host As OutlookHostFixture)
        _host = host
    End Sub

    <Fact>
    Public Sub ARuleTargetFolderIsKnownByTheSourceKeyItsSynchronizerReports()
        Dim target = _host.Store.GetDefaultFolder(rdoDefaultFolders.olFolderInbox).Folders.Add("Newsletters")
        Dim rule = _host.Store.Rules.Create("to newsletters")
        rule.Actions.MoveToFolder.Enabled = True
        rule.Actions.MoveToFolder.FolderEntryID = target.EntryID
        Module1.Settings.SyncRedirectFolders = True
        Dim addin = GetType(AddinModule).Assembly
        addin.GetType("ZenmeTro.ICS", True).GetField("exchange_profile_name").SetValue(Nothing, MAPIManager.RdoSession.ProfileName)
        Dim syncing = addin.GetType("ZenmeTro.Syncing", True)

        syncing.GetMethod("get_redirect_folders").Invoke(Nothing, {_host.Store.EntryID})

        Dim changes = _host.Store.IPMRootFolder.ExchangeSynchronizer.SyncFolders()
        Dim sourceKey = Enumerable.Range(1, changes.Count).Select(Function(i) changes(i)).Single(Function(f) f.EntryID = target.EntryID).SourceKey
        Dim redirectFolders = CType(syncing.GetField("redirect_folders").GetValue(Nothing), Dictionary(Of String, HashSet(Of String)))
        Assert.Contains(sourceKey, redirectFolders("2"))
    End Sub
End Class
