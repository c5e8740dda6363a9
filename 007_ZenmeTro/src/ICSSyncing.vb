' Finds new mail in the user's primary mailbox with Redemption's Exchange incremental sync, and
' queues each new message's entry ID with its modification time. GetNewEntryIDs drives one run: it
' loads the cached folder map, runs a hierarchy sync from the IPM root to add, refresh or drop
' folders, then runs a content sync in each folder and stores each folder's returned sync state
' back into the map. The map is a dictionary of folder_data keyed by folder source key, plus one
' entry keyed by the store--folder identifier that holds the hierarchy sync state. It is written
' to a JSON file so the next run resumes where this one stopped. All sync work goes through one
' lazily logged-on RDOSession, which GetNewEntryIDs logs off and releases at the end; the module
' also updates shared inbox, sent items and root-store records that the folder checks read.
Imports Redemption
Imports ZenmeTroAPI
Imports Newtonsoft.Json
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports ZenmeTro.ICS
Imports Zenbetra.Common.Logging
Imports Zenbetra.MAPI
Imports Zenbetra.Common.Utilities
Imports System.Collections.Concurrent

''' <summary>
''' Module-level state (the entry ID queue and the ICS session) is created on first use and shared
''' by every call, so the methods here act on one session and one queue at a time.
''' </summary>
Module ICSSyncing
    Public ReadOnly Property ICS_FolderStructureFilePath As String
        Get
            ' All three cache files sit in SyncingDataFolderPath, so delete_folder_cache removes
            ' every one of them in a single recursive delete.
            Return $"{SyncingDataFolderPath}\ICS_syncing_folder_structure.json"
        End Get
    End Property

    Public ReadOnly Property ICS_EmailIdSyncingFilePath As String
        Get
            Return $"{SyncingDataFolderPath}\ICS_syncing_email_ids.json"
        End Get
    End Property
    Public ReadOnly Property ICS_EmailDataSyncingFilePath As String
        Get
            Return $"{SyncingDataFolderPath}\ICS_syncing_email_data.json"
        End Get
    End Property

    ''' <summary>
    ''' Backing field for ICS_EntryIDQueue; it stays Nothing until the property is first read.
    ''' </summary>
    Private _entryIDQueue As PersistentConcurrentQueue(Of KeyValuePair(Of String, Date))

    Public ReadOnly Property ICS_EntryIDQueue As PersistentConcurrentQueue(Of KeyValuePair(Of String, Date))
        Get
            If _entryIDQueue Is Nothing Then
                ' The queue is built with the email-id file path, the same path that
                ' save_emailIDs_cache_local writes to.
                _entryIDQueue = New PersistentConcurrentQueue(Of KeyValuePair(Of String, Date))(ICS_EmailIdSyncingFilePath)
            End If
            Return _entryIDQueue
        End Get
    End Property

    ''' <summary>
    ''' Backing field for rSessionICS; setting the property to Nothing clears it, so the next read
    ''' logs on again.
    ''' </summary>
    Private _rSessionOnline As RDOSession = Nothing

    Private Property rSessionICS As RDOSession
        Get
            ' Each read of rSessionICS after a reset opens a new session, logged on with the
            ' profile of MAPIManager's session, so ICS work does not run on that shared session.
            If _rSessionOnline Is Nothing Then
                _rSessionOnline = Redemption.RedemptionLoader.new_RDOSession()
                createLogEntry(LogEntryType.Information, "Logging on with profile", MAPIManager.RdoSession.ProfileName)
                _rSessionOnline.Logon(MAPIManager.RdoSession.ProfileName, ,, True, , True)
            End If
            Return _rSessionOnline
        End Get
        Set(value As RDOSession)
            _rSessionOnline = value
        End Set
    End Property
    Public Sub GetNewEntryIDs(
                Optional force_resync As Boolean = False,
                Optional sync_only_inbox_and_sent As Boolean = False)
        'sync_only_inbox_and_sent: faster, but skips custom folders
        Dim folder_sync_data As New Dictionary(Of String, folder_data)
        Dim last_sync_folder_sync_data As New Dictionary(Of String, folder_data)
        Dim emails As New List(Of af.emailData)
        Dim badEmails As New af.badEmails

        Dim last_email_address As String = String.Empty
        Try
            ' Logs the managed thread ID so that runs which overlap can be told apart in the log.
            createLogEntry(LogEntryType.Trace, "thread", Thread.CurrentThread.ManagedThreadId)

            If force_resync Then
                ' A forced resync deletes the whole syncing-data directory first, so the folder
                ' map and the queued IDs file start empty.
                reset_cache_data()
            End If

            ' get_send_receive_folders runs before the folder map is built, and the inbox and
            ' sent-item checks later rely on the shared records it fills.
            get_send_receive_folders(rSessionICS)
            log_connection_type()
            ' get_sub_folders reads this flag, so it is cleared only after get_folder_sync_data;
            ' cleared, the stored root sync state is reused on later runs.
            folder_sync_data = get_folder_sync_data()
            reset_folder_list = False
            ' Stamped with the UTC time before any folder is read, so mail that arrives during the
            ' scan comes after this value.
            last_search_time = DateTime.UtcNow
            ' Copied only to log the cutoff; loop_emails reads the cutoff itself when it filters
            ' items.
            Dim lastEmailSyncTime As DateTime = Syncing.lastEmailSyncTime
            createLogEntry(LogEntryType.Information, "lastEmailSyncTime", lastEmailSyncTime)
            Try
                ' On success this returns the updated folder map, including folders that were
                ' skipped unchanged; its Count is what the metric reports.
                last_sync_folder_sync_data = loop_folders(folder_sync_data, emails, badEmails, sync_only_inbox_and_sent)
                createLogEntry(LogEntryType.Metric, "Folders scanned using ICS", $"{{""number_folders_scanned"": {last_sync_folder_sync_data.Count}}}")
            Catch ex As Exception
                'raised errors that showed the looped folders weren't being saved
                reset_folder_list = True
                createLogEntry(LogEntryType.Information, "Error looping folders, resetting folder list next time", "", ex)
                ' Stopping because syncing is disallowed ends the run quietly; any other loop
                ' error is logged only, and the method goes on to its Finally block without
                ' rethrowing.
                If ex.Message = "is_allowed_to_sync=false" Then
                    Return
                End If
            End Try

            For Each item In last_sync_folder_sync_data
                Dim folder = item.Value
                Exit For
            Next
        Catch ex As Exception
            ' Errors from outside the folder loop, such as building the folder map, are logged
            ' here and rethrown to the caller.
            createLogEntry(LogEntryType.Exception, "general error", "", ex)
            Throw
        Finally
            ' The Finally block always clears the in-progress flag, including after the early
            ' Return for a disallowed sync.
            syncInProcess = False
            Try
                ' Logoff is wrapped on its own so that a failure here cannot stop the COM release
                ' and reset below.
                rSessionICS.Logoff()
            Catch ex As Exception
                createLogEntry(LogEntryType.Information, "internal error", "", ex)
            End Try
            If rSessionICS IsNot Nothing Then
                Marshal.ReleaseComObject(rSessionICS)
                ' Clearing the property makes the next run log on a new session instead of reusing
                ' the one just logged off.
                rSessionICS = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Logs the Exchange connection mode of MAPIManager's session by name; a mode not listed in the
    ''' cases writes no log entry.
    ''' </summary>
    Public Sub log_connection_type()
        Select Case MAPIManager.RdoSession.ExchangeConnectionMode
            Case rdoExchangeConnectionMode.olCachedDisconnected
                createLogEntry(LogEntryType.Information, "rdoExchangeConnectionMode.olCachedDisconnected")
            Case rdoExchangeConnectionMode.olCachedOffline
                createLogEntry(LogEntryType.Information, "rdoExchangeConnectionMode.olCachedOffline")
            Case rdoExchangeConnectionMode.olDisconnected
                createLogEntry(LogEntryType.Information, "rdoExchangeConnectionMode.olDisconnected")
            Case rdoExchangeConnectionMode.olNoExchange
                createLogEntry(LogEntryType.Information, "rdoExchangeConnectionMode.olNoExchange")
            Case rdoExchangeConnectionMode.olOffline
                createLogEntry(LogEntryType.Information, "rdoExchangeConnectionMode.olOffline")
            Case rdoExchangeConnectionMode.olCachedConnectedDrizzle
                createLogEntry(LogEntryType.Information, "rdoExchangeConnectionMode.olCachedConnectedDrizzle")
            Case rdoExchangeConnectionMode.olCachedConnectedFull
                createLogEntry(LogEntryType.Information, "rdoExchangeConnectionMode.olCachedConnectedFull")
            Case rdoExchangeConnectionMode.olCachedConnectedHeaders
                createLogEntry(LogEntryType.Information, "rdoExchangeConnectionMode.olCachedConnectedHeaders")
            Case rdoExchangeConnectionMode.olOnline
                createLogEntry(LogEntryType.Information, "rdoExchangeConnectionMode.olOnline")
        End Select
    End Sub
    ''' <summary>
    ''' Builds the folder map: it takes the cached list (local file, or lastSyncOutput.sync_cache
    ''' when a forced resync is flagged), then applies the hierarchy changes to it. Any error
    ''' returns an empty dictionary.
    ''' </summary>
    Public Function get_folder_sync_data() As Dictionary(Of String, folder_data)
        Dim data As New Dictionary(Of String, folder_data)
        Dim cache_data As New Dictionary(Of String, folder_data)
        Try
            createLogEntry(LogEntryType.Information, "thread", Thread.CurrentThread.ManagedThreadId)
            cache_data = get_existing_folder_list(lastSyncOutput.sync_cache)
            createLogEntry(LogEntryType.Trace, "Existing folder count", cache_data.Count)
            Return get_sub_folders(cache_data)
        Catch ex As Exception
            createLogEntry(LogEntryType.Exception, "general error", "", ex)
            Return data
        End Try
    End Function
    ''' <summary>
    ''' Applies server-side folder hierarchy changes to existing_folder_list in place and returns
    ''' it. The root entry, keyed by the store--folder identifier, holds the hierarchy sync state:
    ''' it is passed in to get only the changes since the last run, and it is replaced with the new
    ''' state at the end. On any error the list is returned as it stood at that point.
    ''' </summary>
    Public Function get_sub_folders(
            existing_folder_list As Dictionary(Of String, folder_data)
            ) As Dictionary(Of String, folder_data)

        Dim data As New Dictionary(Of String, folder_data)
        Dim oFolder As RDOFolder = Nothing
        Dim sourceKey_to_match As String = String.Empty
        Dim rSubfolders As RDOSyncFoldersCollection = Nothing
        Dim subfolder As RDOSyncFolderItem = Nothing
        Dim subfolder_data As New folder_data
        Dim folderEntryID As String = String.Empty
        Dim rootIPM_storeFolderID As String = String.Empty
        Dim root_storeID As String = String.Empty
        Dim subfolder_sourcekey_list As New HashSet(Of String)
        Dim oFolder_name As String

        Try
            createLogEntry(LogEntryType.Information, "thread", Thread.CurrentThread.ManagedThreadId)

            root_storeID = get_user_root_Store_FolderID()
            ' The identifier has the form storeEntryID--folderEntryID. If the lookup returned an
            ' empty string, index 1 does not exist, and the error is caught below and the list is
            ' returned unchanged.
            rootIPM_storeFolderID = Split(root_storeID, "--")(0)
            folderEntryID = Split(root_storeID, "--")(1)
            oFolder = rSessionICS.GetFolderFromID(folderEntryID, rootIPM_storeFolderID, MAPI_NO_CACHE Or MAPI_BEST_ACCESS)
            oFolder_name = oFolder.Name
            createLogEntry(LogEntryType.Information, "getting folder", oFolder_name)
            ' With no stored state, or when a reset is requested, an empty string makes
            ' SyncFolders report every folder rather than only the changes.
            If existing_folder_list.TryGetValue(root_storeID, subfolder_data) And Not reset_folder_list Then
                sourceKey_to_match = subfolder_data.folder_syncData
                createLogEntry(LogEntryType.Trace, "Retrieved hash for root folder", sourceKey_to_match)
            Else
                sourceKey_to_match = String.Empty
            End If
            Dim rootFolderSync As RDOFolderSynchronizer = oFolder.ExchangeSynchronizer
            ' Only these folder properties are requested from the synchronizer; the loop below
            ' reads the source key, entry ID and kind from each item.
            With rootFolderSync.IncludeSyncProperties
                .Clear()
                .Add(Consts.MAPI_PR_ENTRYID)
                .Add(Consts.MAPI_PR_DISPLAY_NAME_W)
                .Add(Consts.MAPI_PR_SOURCE_KEY)
                .Add(Consts.MAPI_PR_STORE_ENTRYID)
                .Add(Consts.MAPI_PR_CHANGE_KEY)
                .Add(Consts.MAPI_PR_LAST_MODIFICATION_TIME)
            End With
            rSubfolders = rootFolderSync.SyncFolders(sourceKey_to_match)
            Dim count = rSubfolders.Count
            createLogEntry(LogEntryType.Information, "SyncFolder count", count)
            Dim i = 0
            ' The COM collection is 1-based. Each item is released in Finally, so a failure on one
            ' folder is logged and the loop goes on to the next.
            For loop_index = 1 To rSubfolders.Count
                Try
                    subfolder = rSubfolders(loop_index)
                    If subfolder.Kind <> rdoSyncFolderKind.sfkDeleted Then
                        'new or updated
                        subfolder_sourcekey_list.Add(subfolder.SourceKey)
                        get_subfolder_data(
                            existing_folder_list, rootIPM_storeFolderID,
                            subfolder.SourceKey, subfolder.EntryID
                        )
                    Else
                        'deleted
                        If existing_folder_list.ContainsKey(subfolder.SourceKey) Then
                            ' A deleted folder is removed only if it was cached; a deletion for an
                            ' unknown source key is ignored.
                            createLogEntry(LogEntryType.Information, "folder deleted", existing_folder_list.Item(subfolder.SourceKey).name)
                            existing_folder_list.Remove(subfolder.SourceKey)
                        End If
                    End If
                    i = i + 1
                    ' Progress is logged every fifth folder, e.g. at 5 / 23, 10 / 23, 15 / 23 and
                    ' 20 / 23.
                    If i Mod 5 = 0 Then
                        createLogEntry(LogEntryType.Information, "SyncFolder data loop progress", $"{i} / {count}")
                    End If
                Catch ex As Exception
                    createLogEntry(LogEntryType.Exception, "Error iterating SyncFolders", "", ex)
                Finally
                    If subfolder IsNot Nothing Then
                        Marshal.ReleaseComObject(subfolder)
                        subfolder = Nothing
                    End If
                End Try
            Next

            ' This pruning runs only after a full sync, because an incremental sync reports only
            ' changed folders. It also removes the root entry, which the lines below add back.
            If reset_folder_list Then
                Dim keys_to_be_removed As New List(Of String)
                keys_to_be_removed = (From k In existing_folder_list.Keys Where subfolder_sourcekey_list.Contains(k) = False Select k).ToList
                For Each k In keys_to_be_removed
                    existing_folder_list.Remove(k)
                Next
            End If

            ' SyncData is the hierarchy state after this pass; storing it on the root entry makes
            ' the next call incremental.
            subfolder_data.folder_syncData = rSubfolders.SyncData
            ' subfolder_data still holds what TryGetValue loaded for the root entry, or a default
            ' value if there was none, so only these four fields are overwritten.
            subfolder_data.name = LCase(oFolder_name)
            subfolder_data.entry_ID = folderEntryID
            subfolder_data.source_key = root_storeID
            If existing_folder_list.ContainsKey(root_storeID) Then
                'Avoid duplicate key error (seen once)
                existing_folder_list(root_storeID) = subfolder_data
            Else
                existing_folder_list.Add(root_storeID, subfolder_data)
            End If
            Return existing_folder_list
        Catch ex As Exception
            createLogEntry(LogEntryType.Exception, "general error", "", ex)
            Return existing_folder_list
        Finally
            If oFolder IsNot Nothing Then
                Marshal.ReleaseComObject(oFolder)
                oFolder = Nothing
            End If

            If rSubfolders IsNot Nothing Then
                Marshal.ReleaseComObject(rSubfolders)
                rSubfolders = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns storeEntryID--IPMRootFolderEntryID for the first mail account in the account order,
    ''' and records the same root folder in informationStore_data so that loop_folders can skip it.
    ''' With no accounts, or on any error, it returns whatever identifier was built so far, which is
    ''' empty in both cases.
    ''' </summary>
    Public Function get_user_root_Store_FolderID() As String
        Dim accs As RDOAccounts = Nothing
        Dim order As RDOAccountOrderList = Nothing
        Dim acc As RDOAccount = Nothing
        Dim accName As String = String.Empty
        Dim f As RDOFolder2 = Nothing
        Dim identifier As String = String.Empty
        Dim oIMAPAccount As RDOIMAPAccount = Nothing
        Dim oExchangeAccount As RDOExchangeAccount = Nothing
        Dim store As RDOExchangeMailboxStore = Nothing
        Dim oIMAPStore As RDOStore = Nothing
        Try
            accs = MAPIManager.RdoSession.Accounts
            order = accs.GetOrder(rdoAccountCategory.acMail)
            If order IsNot Nothing AndAlso order.Count > 0 Then
                ' The account order list is 1-based, so this is the first mail account.
                acc = order.Item(1)
                ' Only Exchange accounts take this branch; any other account type goes down the
                ' IMAP path, and if it is not an IMAP account the cast gives Nothing and the
                ' resulting error is logged.
                If acc.AccountType = rdoAccountType.atExchange Then
                    oExchangeAccount = TryCast(acc, RDOExchangeAccount)
                    store = oExchangeAccount.PrimaryStore
                    f = store.IPMRootFolder
                    ' The store entry ID comes before "--" and the folder entry ID after it;
                    ' get_sub_folders splits the value in that order.
                    identifier = store.EntryID & "--" & f.EntryID
                    informationStore_data.entry_ID = f.EntryID
                    informationStore_data.root_store_ID = store.EntryID
                    informationStore_data.name = LCase(f.Name)
                Else
                    'IMAP
                    oIMAPAccount = TryCast(acc, RDOIMAPAccount)
                    oIMAPStore = oIMAPAccount.Store
                    f = oIMAPStore.IPMRootFolder
                    identifier = oIMAPStore.EntryID & "--" & f.EntryID
                    informationStore_data.entry_ID = f.EntryID
                    informationStore_data.root_store_ID = oIMAPStore.EntryID
                    informationStore_data.name = LCase(f.Name)
                End If
                createLogEntry(LogEntryType.Information, "store.GetRootFolder.FolderPath", f.FolderPath)
            Else
                createLogEntry(LogEntryType.Information, "No accounts")
            End If

            createLogEntry(LogEntryType.Information, "Returning value", identifier)
            Return identifier
        Catch ex As Exception
            createLogEntry(LogEntryType.Exception, "general error", "", ex)
            Return identifier
        Finally
            ' Each COM object from this lookup is released in Finally, whichever branch ran and
            ' whether or not it failed.
            If f IsNot Nothing Then
                Marshal.ReleaseComObject(f)
                f = Nothing
            End If
            If store IsNot Nothing Then
                Marshal.ReleaseComObject(store)
                store = Nothing
            End If
            If oIMAPStore IsNot Nothing Then
                Marshal.ReleaseComObject(oIMAPStore)
                oIMAPStore = Nothing
            End If
            If oExchangeAccount IsNot Nothing Then
                Marshal.ReleaseComObject(oExchangeAccount)
                oExchangeAccount = Nothing
            End If
            If oIMAPAccount IsNot Nothing Then
                Marshal.ReleaseComObject(oIMAPAccount)
                oIMAPAccount = Nothing
            End If
            If acc IsNot Nothing Then
                Marshal.ReleaseComObject(acc)
                acc = Nothing
            End If
            If order IsNot Nothing Then
                Marshal.ReleaseComObject(order)
                order = Nothing
            End If
            If accs IsNot Nothing Then
                Marshal.ReleaseComObject(accs)
                accs = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Adds or refreshes the map entry for one folder reported by the hierarchy sync. It also
    ''' refreshes the shared inbox or sent-items record when the folder is one of those. Failing to
    ''' open the folder, or an ignored name, leaves the map untouched for that source key.
    ''' </summary>
    Public Sub get_subfolder_data(
            ByRef existing_folder_list As Dictionary(Of String, folder_data),
            root_storeID As String,
            source_key As String,
            entryID As String
            )
        Dim subfolder_sync As RDOFolder2 = Nothing
        Dim subfolder_or_inbox_data As New folder_data
        Dim subfolder_data_to_save As New folder_data
        Try
            createLogEntry(LogEntryType.Trace, "thread", Thread.CurrentThread.ManagedThreadId)
            Try
                createLogEntry(LogEntryType.Trace, "getting folder from ID", entryID)
                subfolder_sync = rSessionICS.GetFolderFromID(entryID, root_storeID, MAPI_BEST_ACCESS Or MAPI_NO_CACHE)
            Catch ex As Exception
                createLogEntry(LogEntryType.Warning, "error getting folder", "", ex)
                ' A folder that cannot be opened is skipped without error, so it does not enter
                ' the map during this pass.
                Return
            End Try
            createLogEntry(LogEntryType.Trace, "got folder", subfolder_sync.Name)
            'If it's an ignored or blacklisted folder, skip it
            If is_ignoreFolder(LCase(subfolder_sync.Name)) Then
                Return
            End If
            ' Only the item sync state carries over from the cached entry, so the content sync
            ' resumes from where it stopped; the other fields are rebuilt from the live folder.
            If existing_folder_list.TryGetValue(source_key, subfolder_or_inbox_data) Then
                subfolder_data_to_save.item_syncData = subfolder_or_inbox_data.item_syncData
                createLogEntry(LogEntryType.Trace, "folder has existing hash", subfolder_data_to_save.item_syncData)
            End If

            subfolder_data_to_save.entry_ID = entryID
            subfolder_data_to_save.root_store_ID = root_storeID
            subfolder_data_to_save.source_key = source_key
            subfolder_data_to_save.name = LCase(subfolder_sync.Name)
            ' The indexer adds or overwrites, so a folder reported twice in one pass does not
            ' raise a duplicate-key error.
            existing_folder_list(source_key) = subfolder_data_to_save

            ' Matching by entry ID ties the shared inbox record to this folder's source key, which
            ' checkInbox then uses as its map key.
            If subfolder_sync.EntryID = inbox_data.entry_ID Then
                createLogEntry(LogEntryType.Trace, "folder is Inbox")
                inbox_data.entry_ID = entryID
                inbox_data.root_store_ID = root_storeID
                inbox_data.source_key = source_key
                inbox_data.name = LCase(subfolder_sync.Name)
                ' A stored sync state is copied only when it exists, so a state already held in
                ' inbox_data is not wiped by an empty one.
                If Not String.IsNullOrEmpty(subfolder_or_inbox_data.item_syncData) Then
                    inbox_data.item_syncData = subfolder_or_inbox_data.item_syncData
                End If
            ElseIf subfolder_sync.EntryID = sentItems_data.entry_ID Then
                createLogEntry(LogEntryType.Trace, "folder is Sent Items")
                sentItems_data.entry_ID = entryID
                sentItems_data.root_store_ID = root_storeID
                sentItems_data.source_key = source_key
                sentItems_data.name = LCase(subfolder_sync.Name)
                If Not String.IsNullOrEmpty(subfolder_or_inbox_data.item_syncData) Then
                    sentItems_data.item_syncData = subfolder_or_inbox_data.item_syncData
                End If
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.Information, "general error", "", ex)
            Return
        Finally
            If subfolder_sync IsNot Nothing Then
                Marshal.ReleaseComObject(subfolder_sync)
                subfolder_sync = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Loads the cached folder map. Normally it reads the local JSON file; when
    ''' lastSyncOutput.force_resync is set it uses cloud_list_str instead. A missing file, an empty
    ''' string or a parse error yields an empty dictionary.
    ''' </summary>
    Public Function get_existing_folder_list(
            Optional cloud_list_str As String = ""
            ) As Dictionary(Of String, folder_data)
        Dim existing_list As New Dictionary(Of String, folder_data)
        Dim data As String = String.Empty
        Try
            createLogEntry(LogEntryType.Information, "thread", Thread.CurrentThread.ManagedThreadId)
            If Not lastSyncOutput.force_resync Then
                If File.Exists(ICS_FolderStructureFilePath) Then
                    ' If the file holds invalid JSON, the exception leaves existing_list as the
                    ' empty dictionary, and that is what the Catch returns.
                    existing_list = JsonConvert.DeserializeObject(Of Dictionary(Of String, folder_data))(File.ReadAllText(ICS_FolderStructureFilePath))
                End If
            ElseIf Not String.IsNullOrEmpty(cloud_list_str) Then
                existing_list = JsonConvert.DeserializeObject(Of Dictionary(Of String, folder_data))(cloud_list_str)
            End If
            Return existing_list
        Catch ex As Exception
            createLogEntry(LogEntryType.Exception, "general error", "", ex)
            Return existing_list
        End Try
    End Function
    ''' <summary>
    ''' Checks a name against the ignore list and the blacklist by whole-name equality. loop_folders
    ''' and checkRedirectFolders test by substring instead: with an entry "junk", "junk email"
    ''' passes here but is skipped there.
    ''' </summary>
    Public Function is_ignoreFolder(folderName As String) As Boolean
        Try
            If ignore_folders.Any(Function(w) folderName = w.ToLower) Then
                Return True
            End If
            ' Blacklist entries are lowercased before comparing, as callers pass a lowercased
            ' name. Any error counts as not ignored.
            If Settings.BlackLists.folders IsNot Nothing Then
                If Settings.BlackLists.folders.Any(Function(w) folderName = w.ToLower) Then
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs a content sync on the inbox only, enqueues new message IDs, and writes the folder's new
    ''' item sync state back into folder_sync_data. If the inbox source key is not in the map, the
    ''' lookup throws, and the error is logged and rethrown.
    ''' </summary>
    Public Sub checkInbox(
            ByRef rSession As RDOSession,
            ByRef folder_sync_data As Dictionary(Of String, folder_data),
            ByRef emails As List(Of af.emailData),
            ByRef badEmails As af.badEmails,
            ByRef ZenmeTroAPI As af
        )
        Dim oFolder As RDOFolder2 = Nothing
        ' The filter limits the sync to items whose message class starts with IPM.Note, so
        ' calendar, contact and task items are not returned.
        Dim filter_str As String = " MessageClass LIKE 'IPM.Note%' "
        Dim rSyncItems As RDOSyncMessagesCollection = Nothing
        Dim folderName As String = String.Empty
        Try
            createLogEntry(LogEntryType.Information, "Scanning Inbox")
            Dim data As New folder_data
            oFolder = rSession.GetFolderFromID(inbox_data.entry_ID, inbox_data.root_store_ID, MAPI_BEST_ACCESS Or MAPI_NO_CACHE)
            folderName = LCase(oFolder.Name)
            createLogEntry(LogEntryType.Information, "Extracting email IDs from folder", folderName)

            Dim rFolderSync As IRDOFolderSynchronizer = oFolder.ExchangeSynchronizer
            With rFolderSync.IncludeSyncProperties
                .Clear()
                .Add(Consts.MAPI_PR_ENTRYID)
                .Add(Consts.MAPI_PR_SUBJECT_W)
                .Add(Consts.MAPI_PR_SOURCE_KEY)
                .Add(Consts.MAPI_PR_CHANGE_KEY)
                .Add(Consts.MAPI_PR_LAST_MODIFICATION_TIME)
                .Add(Consts.MAPI_PR_CLIENT_SUBMIT_TIME)
                .Add(Consts.MAPI_PR_MESSAGE_DELIVERY_TIME)
            End With

            ' Passing the stored item sync state returns only the changes since the last sync; an
            ' empty or missing state returns the folder's whole contents.
            rSyncItems = rFolderSync.SyncItems(folder_sync_data.Item(inbox_data.source_key).item_syncData, filter_str)
            loop_emails(rSyncItems, inbox_data.source_key, emails, badEmails, ZenmeTroAPI)
            ' folder_data is a Structure, so a value read from the dictionary is a copy; a new
            ' value is built and assigned back so that the map holds the new sync state.
            data.item_syncData = rSyncItems.SyncData
            data.entry_ID = folder_sync_data.Item(inbox_data.source_key).entry_ID
            data.root_store_ID = folder_sync_data.Item(inbox_data.source_key).root_store_ID
            data.source_key = folder_sync_data.Item(inbox_data.source_key).source_key
            data.folder_syncData = folder_sync_data.Item(inbox_data.source_key).folder_syncData
            data.name = folder_sync_data.Item(inbox_data.source_key).name
            folder_sync_data.Item(inbox_data.source_key) = data
            data = Nothing
        Catch ex As Exception
            createLogEntry(LogEntryType.Exception, "general error", "", ex)
            Throw
        Finally
            If oFolder IsNot Nothing Then
                Marshal.ReleaseComObject(oFolder)
                oFolder = Nothing
            End If
            Dim data As folder_data = Nothing
            data = Nothing
            If rSyncItems IsNot Nothing Then
                Marshal.ReleaseComObject(rSyncItems)
                rSyncItems = Nothing
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Works exactly like checkInbox, but for the folder recorded in sentItems_data; the same
    ''' missing-key and rethrow behaviour applies.
    ''' </summary>
    Public Sub checkSentItems(
        ByRef rSession As RDOSession,
        ByRef folder_sync_data As Dictionary(Of String, folder_data),
        ByRef emails As List(Of af.emailData),
        ByRef badEmails As af.badEmails,
        ByRef ZenmeTroAPI As af
    )
        Dim oFolder As RDOFolder2 = Nothing
        Dim filter_str As String = " MessageClass LIKE 'IPM.Note%' "
        Dim rSyncItems As RDOSyncMessagesCollection = Nothing
        Dim folderName As String = String.Empty
        Try
            createLogEntry(LogEntryType.Information, "Scanning Sent Items")
            Dim data As New folder_data
            oFolder = rSession.GetFolderFromID(sentItems_data.entry_ID, sentItems_data.root_store_ID, MAPI_BEST_ACCESS Or MAPI_NO_CACHE)
            folderName = LCase(oFolder.Name)
            createLogEntry(LogEntryType.Information, "Extracting email IDs from folder", folderName)

            Dim rFolderSync As IRDOFolderSynchronizer = oFolder.ExchangeSynchronizer
            With rFolderSync.IncludeSyncProperties
                .Clear()
                .Add(Consts.MAPI_PR_ENTRYID)
                .Add(Consts.MAPI_PR_SUBJECT_W)
                .Add(Consts.MAPI_PR_SOURCE_KEY)
                .Add(Consts.MAPI_PR_CHANGE_KEY)
                .Add(Consts.MAPI_PR_LAST_MODIFICATION_TIME)
                .Add(Consts.MAPI_PR_CLIENT_SUBMIT_TIME)
                .Add(Consts.MAPI_PR_MESSAGE_DELIVERY_TIME)
            End With

            ' The stored state for the sent-items source key makes this an incremental sync; the
            ' new state is stored back after loop_emails runs.
            rSyncItems = rFolderSync.SyncItems(folder_sync_data.Item(sentItems_data.source_key).item_syncData, filter_str)
            loop_emails(rSyncItems, sentItems_data.source_key, emails, badEmails, ZenmeTroAPI)
            data.item_syncData = rSyncItems.SyncData
            data.entry_ID = folder_sync_data.Item(sentItems_data.source_key).entry_ID
            data.root_store_ID = folder_sync_data.Item(sentItems_data.source_key).root_store_ID
            data.source_key = folder_sync_data.Item(sentItems_data.source_key).source_key
            data.folder_syncData = folder_sync_data.Item(sentItems_data.source_key).folder_syncData
            data.name = folder_sync_data.Item(sentItems_data.source_key).name
            folder_sync_data.Item(sentItems_data.source_key) = data
            data = Nothing
        Catch ex As Exception
            createLogEntry(LogEntryType.Exception, "general error", "", ex)
            Throw
        Finally
            If oFolder IsNot Nothing Then
                Marshal.ReleaseComObject(oFolder)
                oFolder = Nothing
            End If
            Dim data As folder_data = Nothing
            data = Nothing
            If rSyncItems IsNot Nothing Then
                Marshal.ReleaseComObject(rSyncItems)
                rSyncItems = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs a content sync on each folder key listed in redirect_folders.Item(2), using the inbox's
    ''' store ID to open it. Errors in one folder are logged and the loop moves on, so one bad
    ''' folder does not stop the rest; only errors outside the loop are rethrown.
    ''' </summary>
    Public Sub checkRedirectFolders(
            ByRef rSession As RDOSession,
            ByRef folder_sync_data As Dictionary(Of String, folder_data),
            ByRef emails As List(Of af.emailData),
            ByRef badEmails As af.badEmails,
            ByRef ZenmeTroAPI As af
        )
        Dim oFolder As RDOFolder2 = Nothing
        Dim filter_str As String = " MessageClass LIKE 'IPM.Note%' "
        Dim rSyncItems As RDOSyncMessagesCollection = Nothing
        Dim foldername As String = String.Empty
        Try
            createLogEntry(LogEntryType.Information, "Scanning Redirect Folders")
            For Each redirect_folder In redirect_folders.Item(2)
                Try
                    ' A key that is absent from folder_sync_data throws here; the Catch below logs
                    ' that case as information, not as an exception.
                    oFolder = rSession.GetFolderFromID(folder_sync_data(redirect_folder).entry_ID, inbox_data.root_store_ID, MAPI_BEST_ACCESS Or MAPI_NO_CACHE)
                    foldername = LCase(oFolder.Name)
                    Dim currentFolderMessageClass As String = oFolder.DefaultMessageClass

                    ' A blank default message class skips this whole check, including the
                    ' ignore-list test, so such a folder is filtered only by the blacklist below.
                    If Not String.IsNullOrWhiteSpace(currentFolderMessageClass) Then
                        If (currentFolderMessageClass.StartsWith("IPM.Note", StringComparison.InvariantCultureIgnoreCase) Or
                        currentFolderMessageClass.StartsWith("IPM.Imap", StringComparison.InvariantCultureIgnoreCase)) _
                         And Not ignore_folders.Any(Function(w) foldername.Contains(w.ToLower)) Then
                            'good to go
                        Else
                            createLogEntry(LogEntryType.Trace, "Skipping", foldername)
                            Continue For
                        End If
                    End If

                    If Settings.BlackLists.folders IsNot Nothing AndAlso Settings.BlackLists.folders.Count > 0 Then
                        ' An empty folder name counts as blacklisted, but only when the blacklist
                        ' has at least one entry.
                        If String.IsNullOrEmpty(foldername) OrElse Settings.BlackLists.folders.Any(Function(w) foldername.Contains(w.ToLower)) Then
                            createLogEntry(LogEntryType.Trace, "Blacklisted", foldername)
                            Continue For
                        End If
                    End If


                    Dim rFolderSync As IRDOFolderSynchronizer = oFolder.ExchangeSynchronizer
                    With rFolderSync.IncludeSyncProperties
                        .Clear()
                        .Add(Consts.MAPI_PR_ENTRYID)
                        .Add(Consts.MAPI_PR_SUBJECT_W)
                        .Add(Consts.MAPI_PR_SOURCE_KEY)
                        .Add(Consts.MAPI_PR_CHANGE_KEY)
                        .Add(Consts.MAPI_PR_LAST_MODIFICATION_TIME)
                        .Add(Consts.MAPI_PR_CLIENT_SUBMIT_TIME)
                        .Add(Consts.MAPI_PR_MESSAGE_DELIVERY_TIME)
                    End With
                    rSyncItems = rFolderSync.SyncItems(folder_sync_data.Item(redirect_folder).item_syncData, filter_str)
                    createLogEntry(LogEntryType.Information, "Extracting email IDs from folder", foldername & ":" & rSyncItems.Count)

                    loop_emails(rSyncItems, folder_sync_data.Item(redirect_folder).entry_ID, emails, badEmails, ZenmeTroAPI)
                    ' The struct is copied, updated and stored back, because changing a field on a
                    ' dictionary value directly would not change the stored entry.
                    Dim redirect_data As folder_data = folder_sync_data.Item(redirect_folder)
                    redirect_data.item_syncData = rSyncItems.SyncData
                    folder_sync_data.Item(redirect_folder) = redirect_data

                Catch ex As Exception
                    ' Either this HResult or the missing-key message marks a redirect folder that
                    ' is not in the map, and it is logged at a lower level than other errors.
                    If ex.HResult = -2146232969 OrElse ex.Message.Contains("The given key was not present in the dictionary.") Then
                        createLogEntry(LogEntryType.Information, "Redirect folder doesn't exist", "", ex)
                    Else
                        createLogEntry(LogEntryType.Exception, "error looping folders", "", ex)
                    End If
                Finally
                    If oFolder IsNot Nothing Then
                        Marshal.ReleaseComObject(oFolder)
                        oFolder = Nothing
                    End If
                    If rSyncItems IsNot Nothing Then
                        Marshal.ReleaseComObject(rSyncItems)
                        rSyncItems = Nothing
                    End If
                End Try
            Next

        Catch ex As Exception
            createLogEntry(LogEntryType.Exception, "general error", "", ex)
            Throw
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Runs a content sync on every mapped folder, or only on the inbox, sent items and redirect
    ''' folders when sync_only_inbox_and_sent is set. It enqueues new message IDs and returns the
    ''' map with each scanned folder's new item sync state. The folder cache file is rewritten after
    ''' each scanned folder, and any folder error is rethrown, which ends the loop.
    ''' </summary>
    Public Function loop_folders(
            folder_sync_data As Dictionary(Of String, folder_data),
            ByRef emails As List(Of af.emailData),
            ByRef badEmails As af.badEmails,
            sync_only_inbox_and_sent As Boolean
        ) As Dictionary(Of String, folder_data)
        Dim oFolder As RDOFolder2 = Nothing
        Dim current_folder_name As String = String.Empty
        Dim filter_str As String = " MessageClass Like 'IPM.Note%' "
        Dim rSyncItems As RDOSyncMessagesCollection = Nothing
        Dim ZenmeTroAPI As New af
        Dim folderName As String = String.Empty
        Dim folder_sync_data_total As Dictionary(Of String, folder_data)
        Try
            createLogEntry(LogEntryType.Trace, "thread", Thread.CurrentThread.ManagedThreadId)
            ' Updates go into this copy because assigning into folder_sync_data while the For Each
            ' enumerates it would throw; skipped folders are written back unchanged.
            folder_sync_data_total = folder_sync_data.ToDictionary(Function(i) i.Key, Function(i) i.Value)
            ' This branch works on folder_sync_data itself and writes it to the cache file before
            ' returning it.
            If sync_only_inbox_and_sent = True Then
                'skipping other folders
                createLogEntry(LogEntryType.Information, "scan_all_folders=FALSE")
                checkInbox(rSessionICS, folder_sync_data, emails, badEmails, ZenmeTroAPI)
                checkSentItems(rSessionICS, folder_sync_data, emails, badEmails, ZenmeTroAPI)

                ' The redirect-folder scan runs only when both the setting and the inbox-rules
                ' flag are true. It holds redirect_folder_lock so that no other code under that
                ' lock changes the redirect list at the same time.
                If Settings.SyncRedirectFolders And has_inbox_rules Then
                    SyncLock redirect_folder_lock
                        checkRedirectFolders(rSessionICS, folder_sync_data, emails, badEmails, ZenmeTroAPI)
                    End SyncLock
                End If
                save_folder_cache(
                            JsonConvert.SerializeObject(folder_sync_data)
                            )
                Return folder_sync_data
            End If
            'exchange and other email types
            Dim count As Integer = 0

            createLogEntry(LogEntryType.Information, "Looping folders count", folder_sync_data.Count)

            Dim isFolderHidden As Boolean = False
            Dim last_folder_name As String = String.Empty
            For Each folder In folder_sync_data
                Try
                    Dim data As New folder_data

                    createLogEntry(LogEntryType.Information, "Looping name / folder_id", folder.Value.name & " / " & folder.Key)

                    ' The IPM root has no mail of its own to scan, and its entry carries the
                    ' hierarchy sync state, so it is kept as is.
                    If folder.Value.entry_ID = informationStore_data.entry_ID Then
                        createLogEntry(LogEntryType.Trace, "Skipping", "top of information store")
                        folder_sync_data_total(folder.Key) = folder.Value
                        Continue For
                    End If

                    oFolder = rSessionICS.GetFolderFromID(folder.Value.entry_ID, folder.Value.root_store_ID, MAPI_BEST_ACCESS Or MAPI_NO_CACHE)
                    folderName = LCase(oFolder.Name)
                    createLogEntry(LogEntryType.Information, "Retrieved folder from ID", folderName)
                    Try
                        Try
                            ' Reads a boolean folder property through its DASL property-tag name.
                            ' A folder without it, or any read failure, counts as not hidden.
                            isFolderHidden = CBool(CStr(oFolder("http://schemas.microsoft.com/mapi/proptag/0x10F4000B")))
                        Catch ex As Exception
                            isFolderHidden = False
                        End Try
                    Catch ex As Exception
                        createLogEntry(LogEntryType.Exception, "error getting is folder hidden", "", ex)
                    End Try
                    If isFolderHidden Then
                        createLogEntry(LogEntryType.Trace, "Skipping hidden", folderName)
                        folder_sync_data_total(folder.Key) = folder.Value
                        Continue For
                    End If
                    Dim currentFolderMessageClass As String = oFolder.DefaultMessageClass

                    ' As in checkRedirectFolders, a blank default message class lets the folder
                    ' through; only a set class that begins with neither IPM.Note nor IPM.Imap is
                    ' skipped.
                    If Not String.IsNullOrWhiteSpace(currentFolderMessageClass) Then
                        If (Not currentFolderMessageClass.StartsWith("IPM.Note", StringComparison.InvariantCultureIgnoreCase) AndAlso
                        Not currentFolderMessageClass.StartsWith("IPM.Imap", StringComparison.InvariantCultureIgnoreCase)) Then
                            'If a message class is set to another type
                            createLogEntry(LogEntryType.Trace, "Skipping unsupported DefaultMessageClass", folderName)
                            folder_sync_data_total(folder.Key) = folder.Value
                            Continue For
                        End If
                    End If

                    ' Ignore and blacklist entries match by substring here, so an entry "archive"
                    ' also skips "old archive 2020".
                    If ignore_folders.Any(Function(w) folderName.Contains(w.ToLower)) Then
                        createLogEntry(LogEntryType.Trace, "Skipping ignore_folder", folderName)
                        folder_sync_data_total(folder.Key) = folder.Value
                        Continue For
                    End If


                    If Settings.BlackLists.folders IsNot Nothing AndAlso Settings.BlackLists.folders.Count > 0 Then
                        If Settings.BlackLists.folders.Any(Function(w) folderName.Contains(w.ToLower)) Then
                            createLogEntry(LogEntryType.Trace, "Skipping blacklist_folder", folderName)
                            folder_sync_data_total(folder.Key) = folder.Value
                            Continue For
                        End If
                    End If

                    Dim rFolderSync As RDOFolderSynchronizer = oFolder.ExchangeSynchronizer
                    With rFolderSync.IncludeSyncProperties
                        .Clear()
                        .Add(Consts.MAPI_PR_ENTRYID)
                        .Add(Consts.MAPI_PR_SUBJECT_W)
                        .Add(Consts.MAPI_PR_SOURCE_KEY)
                        .Add(Consts.MAPI_PR_CHANGE_KEY)
                        .Add(Consts.MAPI_PR_LAST_MODIFICATION_TIME)
                        .Add(Consts.MAPI_PR_CLIENT_SUBMIT_TIME)
                        .Add(Consts.MAPI_PR_MESSAGE_DELIVERY_TIME)
                    End With
                    ' item_syncData from the previous run makes this incremental. For a folder
                    ' first seen in this pass it is empty, so the whole folder is returned.
                    rSyncItems = rFolderSync.SyncItems(folder.Value.item_syncData, filter_str)
                    createLogEntry(LogEntryType.Information, "Extracting email IDs from folder", folderName & ":" & rSyncItems.Count)
                    loop_emails(rSyncItems, folder.Key, emails, badEmails, ZenmeTroAPI)
                    data.item_syncData = rSyncItems.SyncData
                    data.entry_ID = folder.Value.entry_ID
                    data.root_store_ID = folder.Value.root_store_ID
                    data.source_key = folder.Value.source_key
                    data.folder_syncData = folder.Value.folder_syncData
                    data.name = folder.Value.name
                    folder_sync_data_total(folder.Key) = data
                    ' Saving after each folder means a later failure or stop still leaves the sync
                    ' states of the folders already scanned on disk.
                    save_folder_cache(
                                JsonConvert.SerializeObject(folder_sync_data_total)
                                )
                    data = Nothing

                Catch ex As Exception
                    createLogEntry(LogEntryType.Exception, "error looping folders", "", ex)
                    createLogEntry(LogEntryType.Warning, "error folder", folder.Value.name)
                    ' Rethrowing ends the whole loop; GetNewEntryIDs catches it and sets
                    ' reset_folder_list for the next run.
                    Throw
                Finally
                    If oFolder IsNot Nothing Then
                        Marshal.ReleaseComObject(oFolder)
                        oFolder = Nothing
                    End If
                    Dim data As folder_data = Nothing
                    data = Nothing
                    If rSyncItems IsNot Nothing Then
                        Marshal.ReleaseComObject(rSyncItems)
                        rSyncItems = Nothing
                    End If
                End Try
                ' Folders skipped by Continue For jump past this block, so count covers scanned
                ' folders only, and the stop check below is not reached for them. With 12 folders,
                ' after the fifth scanned folder the progress call reports 7 left of 12.
                count = count + 1
                If count Mod 5 = 0 Then
                    createLogEntry(LogEntryType.Information, "SyncFolder extract emailID loop progress", $"{count} / {folder_sync_data.Count}")
                    update_progress(ZenmeTroAPI, "ics", folder_sync_data.Count - count, folder_sync_data.Count, -1, -1)
                End If
                ' Checked after each scanned folder; the thrown message is the exact string
                ' GetNewEntryIDs compares against to return quietly.
                If Not CanSync Then
                    Throw New Exception("is_allowed_to_sync=false")
                End If
            Next

            If IsNothing(folder_sync_data_total) Then
                folder_sync_data_total = New Dictionary(Of String, folder_data)
                createLogEntry(LogEntryType.Warning, "folder_data was null")
            End If
            Return folder_sync_data_total

        Catch ex As Exception
            createLogEntry(LogEntryType.Exception, "general error", "", ex)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Walks one sync collection and enqueues the entry ID of every new message that was last
    ''' modified at or after lastEmailSyncTime. Item errors are logged and skipped, and outer errors
    ''' are logged without rethrowing, so the caller still stores the collection's new sync state.
    ''' </summary>
    Public Sub loop_emails(
            SyncItems As RDOSyncMessagesCollection,
            folder_source_key_str As String,
            ByRef emails As List(Of af.emailData),
            ByRef badEmails As af.badEmails,
            ZenmeTroAPI As af
        )
        Dim Item As RDOSyncMessageItem = Nothing
        Dim i = 0
        Try
            createLogEntry(LogEntryType.Trace, "thread", Thread.CurrentThread.ManagedThreadId)

            If SyncItems.Count > 0 Then
                ' The collection is 1-based; each item is released in Finally on every path,
                ' including an error.
                For loop_index = 1 To SyncItems.Count
                    Item = SyncItems.Item(loop_index)

                    Try
                        i = i + 1
                        ' Progress is logged every 100 items, e.g. at 100 / 350, 200 / 350 and 300
                        ' / 350.
                        If i Mod 100 = 0 Then
                            createLogEntry(LogEntryType.Information, "loop syncItems progress count", $"{i} / {SyncItems.Count}")
                        End If
                        ' Deletions and read-state changes are not enqueued; an item must be new
                        ' or updated, flagged as a new message, and modified no earlier than the
                        ' cutoff. For example, with a cutoff of 09:00, an item modified at 08:59
                        ' is left out.
                        If Item.Kind = rdoSyncMessageKind.smkNewOrUpdated AndAlso Item.IsNewMessage AndAlso Item.LastModificationTime >= lastEmailSyncTime Then
                            SaveItemToSourceKeys(Item, Item.LastModificationTime)
                        End If
                    Catch ex As Exception
                        createLogEntry(LogEntryType.Exception, "error looping emails", "", ex)
                    Finally
                        If Item IsNot Nothing Then
                            Marshal.ReleaseComObject(Item)
                            Item = Nothing
                        End If
                    End Try
                Next
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.Exception, "general error", "", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Adds one entry ID with its timestamp to the shared queue; an error is logged and does not
    ''' stop the caller's loop.
    ''' </summary>
    Public Sub SaveItemToSourceKeys(Item As IRDOSyncMessageItem, timestamp As Date)
        Try
            ICS_EntryIDQueue.Enqueue(New KeyValuePair(Of String, DateTime)(Item.EntryID, timestamp))
        Catch ex As Exception
            createLogEntry(LogEntryType.Exception, "looping emails", "", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Writes the whole string to the email-id file, replacing it unless append is True; any write
    ''' error is swallowed.
    ''' </summary>
    Public Sub save_emailIDs_cache(emailID_list_str As String, Optional append As Boolean = False)
        save_emailIDs_cache_local(emailID_list_str, append)
    End Sub
    Public Sub save_emailIDs_cache_local(emailID_list_str As String, Optional append As Boolean = False)
        Try
            My.Computer.FileSystem.WriteAllText(
             ICS_EmailIdSyncingFilePath,
             emailID_list_str,
             append
            )
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' The folder map is saved both locally and to the cloud target in that order, with the same
    ''' JSON string.
    ''' </summary>
    Public Sub save_folder_cache(
            cloud_list_str As String,
            Optional append As Boolean = False
        )
        save_folder_cache_local(cloud_list_str, append)
        save_folder_cache_cloud(cloud_list_str, append)
    End Sub
    ''' <summary>
    ''' Overwrites the folder structure file unless append is True. Write errors are swallowed, so a
    ''' failed save leaves the previous file in place.
    ''' </summary>
    Public Sub save_folder_cache_local(
            cloud_list_str As String,
            Optional append As Boolean = False
        )
        Try
            My.Computer.FileSystem.WriteAllText(
             ICS_FolderStructureFilePath,
             cloud_list_str,
             append
            )
            ' The flag is cleared only after a successful write; a failed write leaves it set.
            force_resync = False
        Catch ex As Exception
        End Try
    End Sub
    Public Sub save_folder_cache_cloud(
           cloud_list_str As String,
           Optional append As Boolean = False
        )
    End Sub

    ''' <summary>
    ''' Called at the start of a forced resync; it logs the deletion only when delete_folder_cache
    ''' reports success.
    ''' </summary>
    Public Sub reset_cache_data()
        createLogEntry(LogEntryType.Information, "Resetting cached data")
        If delete_folder_cache() Then
            createLogEntry(LogEntryType.Information, "Deleted folder_cache")
        End If
    End Sub
    ''' <summary>
    ''' Removes the whole syncing-data directory and everything in it. It returns True when the
    ''' directory was deleted or did not exist, and False when the delete fails.
    ''' </summary>
    Public Function delete_folder_cache() As Boolean
        Try
            If Directory.Exists(SyncingDataFolderPath) Then
                Directory.Delete(SyncingDataFolderPath, True)
            End If
            Return True
        Catch ex As Exception
            createLogEntry(LogEntryType.Exception, "general error", "", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' One cached folder record. As a Structure it is copied on every read from a dictionary, which
    ''' is why callers build a new value and assign it back. name is stored lowercased. source_key
    ''' is the folder's source key, except on the root entry, where it holds the store--folder
    ''' identifier.
    ''' </summary>
    Public Structure folder_data
        Public name As String
        Public root_store_ID As String
        Public source_key As String
        Public entry_ID As String
        ''' <summary>
        ''' Hierarchy sync state; only the root entry gets a fresh value, and other entries just
        ''' carry along whatever they were given.
        ''' </summary>
        Public folder_syncData As String
        ''' <summary>
        ''' Content sync state for this folder, passed to SyncItems so that each run returns only
        ''' the changes since the last one.
        ''' </summary>
        Public item_syncData As String
    End Structure

End Module
