Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json
Imports Redemption
Imports Zenbetra.Common.Logging
Imports ZenmeTro.Redemption

Module ICS

    Public exchange_user_name As String
    Public exchange_server_name As String
    Public exchange_profile_name As String
    Public MAPI_NO_CACHE As Object = 512
    Public MDB_ONLINE As Object = 256
    Public MAPI_BEST_ACCESS As Object = 16
    Public MDB_NO_MAIL As Object = 128
    Public MDB_TEMPORARY As Object = 32
    ''' <summary>
    ''' True makes the next hierarchy sync ignore its stored checkpoint and prune folders that no
    ''' longer exist.
    ''' </summary>
    Public reset_folder_list As Boolean = True
    ''' <summary>
    ''' type holds "folder_looping" or "uploading", depending on the stage the interrupted run
    ''' reached.
    ''' </summary>
    Public Structure cache_data
        Public addin_version As String
        Public type As String
        Public store_id As String
        Public last_email_sync_time As Date
        Public last_search_time As Date
    End Structure
    ''' <summary>
    ''' Subfolders are keyed by source key and carry item_syncData. The root store entry is keyed
    ''' "storeEntryID--rootFolderEntryID" and carries the hierarchy folder_syncData.
    ''' </summary>
    Public Structure folder_data
        Public name As String
        Public root_store_ID As String
        Public source_key As String
        Public entry_ID As String
        Public folder_syncData As String
        Public item_syncData As String
    End Structure
    Public inbox_data As folder_data = New folder_data()
    Public sentItems_data As folder_data = New folder_data()
    Public informationStore_data As folder_data = New folder_data()
    Public has_inbox_rules As Boolean = False
    Public scan_all_folders As Boolean = True
    Public startup_sync_done As Boolean = False
    Public force_resync As Boolean = False

    Public Sub sync_emails_ICS(send_receive As Boolean)

        Dim rSession As RDOSession = Nothing
        Dim existing_folder_list As Dictionary(Of String, folder_data) = New Dictionary(Of String, folder_data)()
        Dim updated_folder_list As Dictionary(Of String, folder_data) = New Dictionary(Of String, folder_data)()
        Dim source_keys As Dictionary(Of String, Date) = New Dictionary(Of String, Date)
        Dim emails As List(Of ZenmeTroAPI.af.emailData) = New List(Of ZenmeTroAPI.af.emailData)
        Dim badEmails As New ZenmeTroAPI.af.badEmails
        Dim current_store_ID As String = String.Empty
        Dim cached_data As cache_data = New cache_data()


        Try


            createLogEntry(LogEntryType.Debug, "thread", Thread.CurrentThread.ManagedThreadId, Nothing, "", "")

            'if this is the send and receive started event let it run for 5 seconds first to sync the sent items
            If send_receive Then
                Thread.Sleep(5000)
            End If

            If Not CheckInternetConnectionIsAvailable() Then
                createLogEntry(LogEntryType.Info, "no internet connection", "", Nothing, "", "")
            End If

            rSession = RedemptionLoader.new_RDOSession
            createLogEntry(LogEntryType.Info, "Logging on with profile", exchange_profile_name, Nothing, "", "")

            rSession.Logon(exchange_profile_name, Type.Missing, Type.Missing, True, Type.Missing, True)

            log_connection_type(rSession)

            ' This must run before the force_resync checks below, because it is what sets
            ' force_resync and lastEmailSyncTime from the server response.
            get_LastUploadedTimestamp()

            If force_resync Then
                reset_cache_data()
            End If

            createLogEntry(LogEntryType.Debug, "Getting send_receive folders", "", Nothing, "", "")
            ' This must run before get_folder_sync_data. get_subfolder_data recognises Inbox and
            ' Sent Items by comparing against the entry IDs stored here, and only then fills in
            ' their source keys.
            get_send_receive_folders(rSession)

            If force_resync Then
                createLogEntry(LogEntryType.Warning, "Full resynchronization of on-boarding data initiated.", "", Nothing, "", "")
                ' Clearing send_receive makes this run scan as a periodic sync.
                send_receive = False
            Else
                ' On a forced resync the ID cache is not read, since reset_cache_data has just
                ' deleted it.
                source_keys = get_cache_emailIDs()
            End If


            ' A non-empty ID cache means an earlier run stopped before finishing. If it stopped
            ' while uploading, the keys are uploaded here first. If it stopped while looping
            ' folders, the keys stay in source_keys and are merged with the IDs found below.
            If source_keys.Count > 0 Then
                cached_data = get_cache_data()
                createLogEntry(LogEntryType.Info, "Cached data", cached_data.type, Nothing, "", "")
                ' A resumed run takes its scan mode from the periodic setting, whatever triggered
                ' it.
                send_receive = False
                If cached_data.type = "uploading" Then
                    current_store_ID = cached_data.store_id
                    If String.IsNullOrWhiteSpace(current_store_ID) Then
                        ' The part before the first "-" of "storeEntryID--rootFolderEntryID" is
                        ' the store entry ID.
                        current_store_ID = get_user_root_Store_FolderID(rSession).Split("-"c)(0)
                    End If
                    process_cached_emails(rSession, current_store_ID, source_keys, cached_data)

                    ' Reloaded from the ID cache, which now holds only the keys not yet uploaded,
                    ' so keys already uploaded are not uploaded a second time by upload_emails.
                    source_keys = get_cache_emailIDs()
                End If
            End If

            scan_all_folders = do_scan_all_folders(send_receive)
            createLogEntry(LogEntryType.Info, "Scan_all_folders", scan_all_folders, Nothing, "", "")

            existing_folder_list = get_folder_sync_data(rSession, cached_data)
            ' The first sync in the process starts with this True, so it rebuilds the hierarchy
            ' from empty sync data and prunes stale folders. It is set back to True below when the
            ' folder loop fails.
            reset_folder_list = False

            last_search_time = Date.UtcNow

            createLogEntry(LogEntryType.Info, "lastEmailSyncTime", lastEmailSyncTime, Nothing, "", "")
            ' The cache record is marked "folder_looping" and serialized before the loop, because
            ' loop_folders writes this string to disk after each folder. An interrupted loop is
            ' therefore not mistaken for an interrupted upload.
            cached_data.type = "folder_looping"
            cached_data.last_email_sync_time = lastEmailSyncTime
            cached_data.last_search_time = last_search_time
            cached_data.addin_version = versionID
            Try
                updated_folder_list = loop_folders(rSession, existing_folder_list, source_keys, emails, badEmails, JsonConvert.SerializeObject(cached_data))

                createLogEntry(LogEntryType.Info, "Total emails to sync", source_keys.Count, Nothing, "", "")

            Catch ex As Exception
                ' A failed loop makes the next run re-enumerate the whole hierarchy. Unless sync
                ' is disallowed, this run still goes on to upload the IDs collected so far.
                reset_folder_list = True
                updated_folder_list = existing_folder_list

                createLogEntry(LogEntryType.Info, "Error looping folders, restting folder list next time", "", ex, "", "")

                ' This matches the message thrown in loop_folders when CanSync turns false.
                ' Exiting skips the upload, but the Finally block still logs off and clears
                ' syncInProcess.
                If ex.Message = "is_allowed_to_sync=false" Then
                    Exit Sub
                End If
            End Try


            ' Only the first entry's store is used for the whole upload.
            For Each item In updated_folder_list
                ' this assumes all keys have the same store_id 
                current_store_ID = item.Value.root_store_ID
                Exit For
            Next


            ' The "uploading" marker is written by loop_email_ids after each batch. A restart then
            ' takes the resume branch above, using the stored store ID.
            cached_data.type = "uploading"
            cached_data.store_id = current_store_ID
            upload_emails(rSession, source_keys, JsonConvert.SerializeObject(updated_folder_list), current_store_ID, lastEmailSyncTime, JsonConvert.SerializeObject(cached_data))

        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", "", ex, "", "")
        Finally
            Try
                ' rSession can still be Nothing if creation failed. The exception from Logoff is
                ' caught, so the release and the syncInProcess reset below still run.
                rSession.Logoff()
            Catch ex As Exception
                createLogEntry(LogEntryType.Info, "internal error", "", ex, "", "")
            End Try


            If rSession IsNot Nothing Then
                Marshal.ReleaseComObject(rSession)
                rSession = Nothing
            End If

            ' Always cleared, even on errors or an early Exit Sub, so a later sync can start.
            syncInProcess = False
        End Try
    End Sub

    Public Sub reset_cache_data()
        createLogEntry(LogEntryType.Info, "Resetting cached data", "", Nothing, "", "")
        If delete_folder_cache() Then
            createLogEntry(LogEntryType.Info, "Deleted folder_cache", "", Nothing, "", "")
        End If
        If delete_cache_emailIDs() Then
            createLogEntry(LogEntryType.Info, "Deleted cache_emailIDs", "", Nothing, "", "")
        End If
        If delete_cache_data() Then
            createLogEntry(LogEntryType.Info, "Deleted cache_data", "", Nothing, "", "")
        End If
    End Sub

    Public Function do_scan_all_folders(send_receive As Boolean) As Boolean

        ' A full scan always runs until the first startup sync completes, and whenever a resync is
        ' forced.
        If Not startup_sync_done Or force_resync Then
            Return True


        ElseIf send_receive Then
            Select Case Settings.IcsSendReceive

                Case "full"
                    Return True
                Case "inbox_sent"
                    Return False
                ' Unknown or empty setting values default to a full scan; only "inbox_sent" limits
                ' the scan.
                Case Else
                    Return True


            End Select
        Else
            Select Case Settings.IcsPeriodic

                Case "full"
                    Return True
                Case "inbox_sent"
                    Return False
                Case Else
                    Return True
            End Select
        End If

    End Function

    Public Sub get_send_receive_folders(ByRef rSession As RDOSession)

        get_inbox(rSession)
        get_sent_items(rSession)


    End Sub

    Public Sub get_inbox(ByRef rSession As RDOSession)

        Dim rFolder As RDOFolder = Nothing

        Try

            rFolder = rSession.GetDefaultFolder(rdoDefaultFolders.olFolderInbox)
            inbox_data.entry_ID = rFolder.EntryID
            inbox_data.name = rFolder.Name
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", "", ex, "", "")
        Finally
            If rFolder IsNot Nothing Then
                Marshal.ReleaseComObject(rFolder)

            End If
            rFolder = Nothing
        End Try
    End Sub

    Public Sub get_sent_items(ByRef rSession As RDOSession)

        Dim rFolder As RDOFolder = Nothing

        Try
            rFolder = rSession.GetDefaultFolder(rdoDefaultFolders.olFolderSentMail)

            sentItems_data.entry_ID = rFolder.EntryID
            sentItems_data.name = rFolder.Name
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", "", ex, "", "")
        Finally
            If rFolder IsNot Nothing Then
                Marshal.ReleaseComObject(rFolder)

            End If
            rFolder = Nothing
        End Try
    End Sub

    Public Sub process_cached_emails(ByRef rSession As RDOSession, storeID As String, source_keys As Dictionary(Of String, Date), cached_data As cache_data)

        Try

            createLogEntry(LogEntryType.Info, "Processing cached emailIDSs", source_keys.Count, Nothing, "", "")
            createLogEntry(LogEntryType.Info, "Cached last_email_sync_time", cached_data.last_email_sync_time, Nothing, "", "")
            createLogEntry(LogEntryType.Info, "Cached last_search_time", cached_data.last_search_time, Nothing, "", "")
            last_search_time = cached_data.last_search_time
            cached_data.type = "uploading"
            upload_cached_emails(rSession, source_keys, storeID, cached_data.last_email_sync_time, JsonConvert.SerializeObject(cached_data))

            createLogEntry(LogEntryType.Info, "Cached email upload complete", "", Nothing, "", "")
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", "", ex, "", "")
        End Try


    End Sub


    Public Sub log_connection_type(ByRef rSession As RDOSession)

        Select Case rSession.ExchangeConnectionMode

            Case rdoExchangeConnectionMode.olCachedDisconnected
                createLogEntry(LogEntryType.Info, "rdoExchangeConnectionMode.olCachedDisconnected", "", Nothing, "", "")
            Case rdoExchangeConnectionMode.olCachedOffline
                createLogEntry(LogEntryType.Info, "rdoExchangeConnectionMode.olCachedOffline", "", Nothing, "", "")
            Case rdoExchangeConnectionMode.olDisconnected
                createLogEntry(LogEntryType.Info, "rdoExchangeConnectionMode.olDisconnected", "", Nothing, "", "")
            Case rdoExchangeConnectionMode.olNoExchange
                createLogEntry(LogEntryType.Info, "rdoExchangeConnectionMode.olNoExchange", "", Nothing, "", "")
            Case rdoExchangeConnectionMode.olOffline
                createLogEntry(LogEntryType.Info, "rdoExchangeConnectionMode.olOffline", "", Nothing, "", "")
            Case rdoExchangeConnectionMode.olCachedConnectedDrizzle
                createLogEntry(LogEntryType.Info, "rdoExchangeConnectionMode.olCachedConnectedDrizzle", "", Nothing, "", "")
            Case rdoExchangeConnectionMode.olCachedConnectedFull
                createLogEntry(LogEntryType.Info, "rdoExchangeConnectionMode.olCachedConnectedFull", "", Nothing, "", "")
            Case rdoExchangeConnectionMode.olCachedConnectedHeaders
                createLogEntry(LogEntryType.Info, "rdoExchangeConnectionMode.olCachedConnectedHeaders", "", Nothing, "", "")
            Case rdoExchangeConnectionMode.olOnline
                createLogEntry(LogEntryType.Info, "rdoExchangeConnectionMode.olOnline", "", Nothing, "", "")


        End Select


    End Sub


    '******GETTING THE SYNCDATA FOR THE USER FOLDERS******

    Public Function get_folder_sync_data(ByRef rSession As RDOSession, ByRef cached_data As cache_data) As Dictionary(Of String, folder_data)

        Dim updated_folder_list As Dictionary(Of String, folder_data) = New Dictionary(Of String, folder_data)
        Dim existing_folder_list As Dictionary(Of String, folder_data) = New Dictionary(Of String, folder_data)
        Try

            createLogEntry(LogEntryType.Info, "thread", Thread.CurrentThread.ManagedThreadId, Nothing, "", "")
            'Get the existing list of folder_data for this user
            existing_folder_list = get_existing_folder_list(lastSyncOutput.sync_cache)
            createLogEntry(LogEntryType.Debug, "Existing folder count", existing_folder_list.Count, Nothing, "", "")
            ' In Inbox and Sent-only mode a cached list is reused without a hierarchy sync. An
            ' empty list still forces a full enumeration, because checkInbox needs the Inbox
            ' entry.
            If Not scan_all_folders And existing_folder_list.Count > 0 Then
                Return existing_folder_list
            End If

            'do a full sync of the user's mailbox and compares against the last sync_data.  Returns the current sync_data
            Return get_sub_folders(rSession, existing_folder_list, cached_data)

        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", "", ex, "", "")
            Return updated_folder_list

        End Try

    End Function
    Public Sub get_LastUploadedTimestamp()

        Dim API As New ZenmeTroAPI.af
        Dim lastSync_response As String = String.Empty

        Try

            Try
                createLogEntry(LogEntryType.Info, "starting last sync", "", Nothing, "", "")
                createLogEntry(LogEntryType.Info, "getLastSyncTracker", getLastSyncTracker, Nothing, "", "")
                lastSync_response = API.getLastSync(versionID, UserName, CR_Token, lastSyncOutput, getLastSyncTracker, computer_name, "get_last_sync", justOpened)


                If justOpened Then
                    justOpened = False
                End If

            Catch ex As System.Net.WebException
                lastSync_response = String.Empty
                createLogEntry(LogEntryType.Error, "Web Error trying get lastsync", "", ex, "", "")
            Catch ex As Exception
                lastSync_response = String.Empty
                createLogEntry(LogEntryType.Error, "Error trying get lastsync", "", ex, "", "")
            End Try
            ' With no response, the previous lastEmailSyncTime and force_resync stay as they were.
            If lastSync_response = String.Empty Then Exit Sub

            Try
                createLogEntry(LogEntryType.Info, "starting deserializing", "", Nothing, "", "")
                lastSyncOutput = JsonConvert.DeserializeObject(Of ZenmeTroAPI.af.API_LastSyncDateOutput)(lastSync_response)
            Catch ex As Exception
                ' Keeps the previous response object but marks it unusable, so the timestamp and
                ' force flag below are not applied.
                lastSyncOutput.synccode = -1
                createLogEntry(LogEntryType.Error, "Error converting last sync output", "", ex, "", "")
            End Try

            If lastSyncOutput.synccode = 0 Then
                createLogEntry(LogEntryType.Info, "sync code 0", "", Nothing, "", "")
                ' force_resync is only ever raised here. It is cleared by the next successful
                ' write of the folder cache or the email ID cache.
                If lastSyncOutput.force_resync = True Then
                    force_resync = True
                End If
                lastEmailSyncTime = lastSyncOutput.timestamp
                createLogEntry(LogEntryType.Info, "lastEmailSyncTime", lastEmailSyncTime, Nothing, "", "")
                getLastSyncTracker = False

                update_progress(API, "ics", -1, -1, -1, -1, Date.MinValue, Date.MinValue)
            End If

        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", "", ex, "", "")
            Exit Sub

        End Try


    End Sub
    Public Function get_sub_folders(ByRef rSession As RDOSession, existing_folder_list As Dictionary(Of String, folder_data), ByRef cached_data As cache_data) As Dictionary(Of String, folder_data)

        Dim rFolder As RDOFolder = Nothing
        Dim sync_data As String = String.Empty
        Dim folderSynchronizer As RDOSyncFoldersCollection = Nothing
        Dim subFolderSynchronizer As RDOSyncFolderItem = Nothing

        Dim existing_folder_data As folder_data = New folder_data()
        Dim mapiUtils As MAPIUtils = Nothing
        Dim folder_entryID As String = String.Empty
        Dim root_storeID As String = String.Empty
        Dim root_folderID As String = String.Empty

        Dim live_folders As HashSet(Of String) = New HashSet(Of String)

        Try

            createLogEntry(LogEntryType.Info, "thread", Thread.CurrentThread.ManagedThreadId, Nothing, "", "")
            mapiUtils = RedemptionLoader.new_MAPIUtils
            root_folderID = get_user_root_Store_FolderID(rSession)

            ' root_folderID has the form "storeEntryID--rootFolderEntryID". If the lookup returned
            ' an empty string, index (1) throws, and the catch returns the existing list
            ' unchanged.
            root_storeID = Split(root_folderID, "--")(0)
            folder_entryID = Split(root_folderID, "--")(1)
            cached_data.store_id = root_storeID

            rFolder = rSession.GetFolderFromID(folder_entryID, root_storeID, MAPI_NO_CACHE Or MAPI_BEST_ACCESS)
            Dim folder_name As String = rFolder.Name


            'get sync_data for whole store
            createLogEntry(LogEntryType.Info, "getting folder", folder_name, Nothing, "", "")

            ' Empty sync data makes the synchronizer report all folders instead of only the
            ' changes since the stored checkpoint.
            If existing_folder_list.TryGetValue(root_folderID, existing_folder_data) And Not reset_folder_list Then

                sync_data = existing_folder_data.folder_syncData
                createLogEntry(LogEntryType.Debug, "Retrieved hash for root folder", sync_data, Nothing, "", "")
            Else
                sync_data = String.Empty
            End If


            With CType(rFolder.ExchangeSynchronizer, RDOFolderSynchronizer)
                With .IncludeSyncProperties
                    .Clear()
                    .Add(Consts.MAPI_PR_ENTRYID)
                    .Add(Consts.MAPI_PR_DISPLAY_NAME_W)
                    .Add(Consts.MAPI_PR_SOURCE_KEY)
                    .Add(Consts.MAPI_PR_STORE_ENTRYID)
                    .Add(Consts.MAPI_PR_CHANGE_KEY)
                    .Add(Consts.MAPI_PR_LAST_MODIFICATION_TIME)
                End With
                folderSynchronizer = .SyncFolders(sync_data,)
            End With


            Dim folder_count As Integer = folderSynchronizer.Count
            createLogEntry(LogEntryType.Info, "SyncFolder count", folder_count, Nothing, "", "")
            Dim counter As Integer = 0

            For i As Integer = 1 To folderSynchronizer.Count
                Try

                    subFolderSynchronizer = folderSynchronizer.Item(i)

                    ' Live folders are recorded before get_subfolder_data runs. A folder that then
                    ' fails to open, or is ignored, is still treated as live and so is never
                    ' pruned.
                    If subFolderSynchronizer.Kind <> rdoSyncFolderKind.sfkDeleted Then
                        'these live folders are compared with the comple list of folders and any folder that exists in our list but not here is removed
                        live_folders.Add(subFolderSynchronizer.SourceKey)
                        'get the sync data for each sub folder
                        get_subfolder_data(existing_folder_list, root_storeID, subFolderSynchronizer.SourceKey, subFolderSynchronizer.EntryID, rSession, mapiUtils)

                    Else
                        If existing_folder_list.ContainsKey(subFolderSynchronizer.SourceKey) Then
                            createLogEntry(LogEntryType.Info, "folder deleted", existing_folder_list(subFolderSynchronizer.SourceKey).name, Nothing, "", "")
                            existing_folder_list.Remove(subFolderSynchronizer.SourceKey)
                        End If
                    End If

                    counter = counter + 1

                    If counter Mod 5 = 0 Then
                        createLogEntry(LogEntryType.Info, "SyncFolder data loop progress", counter & " / " & folder_count, Nothing, "", "")
                    End If

                Catch ex As Exception
                    createLogEntry(LogEntryType.Error, "Error iterating SyncFolders", "", ex, "", "")
                Finally
                    If subFolderSynchronizer IsNot Nothing Then
                        Marshal.ReleaseComObject(subFolderSynchronizer)
                        subFolderSynchronizer = Nothing
                    End If
                End Try
            Next

            ' Pruning happens only on a reset. In that case the hierarchy sync started from empty
            ' sync data and listed every live folder. An incremental pass lists only changed
            ' folders, so pruning then would drop every unchanged folder.
            If reset_folder_list Then
                Dim to_remove As List(Of String) = New List(Of String)()

                to_remove = (From k In existing_folder_list.Keys Where Not live_folders.Contains(k) Select k).ToList()

                For Each item In to_remove
                    existing_folder_list.Remove(item)
                Next
            End If


            ' The new hierarchy checkpoint is stored on the root entry only. Subfolder entries
            ' carry item checkpoints and are keyed by source key, not by root_folderID.
            existing_folder_data.folder_syncData = folderSynchronizer.SyncData
            existing_folder_data.name = LCase(folder_name)
            existing_folder_data.entry_ID = folder_entryID

            If existing_folder_list.ContainsKey(root_folderID) Then
                existing_folder_list(root_folderID) = existing_folder_data
            Else
                existing_folder_list.Add(root_folderID, existing_folder_data)
            End If


            Return existing_folder_list

        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", "", ex, "", "")
            Return existing_folder_list

        Finally
            If rFolder IsNot Nothing Then
                Marshal.ReleaseComObject(rFolder)
                rFolder = Nothing
            End If

            If folderSynchronizer IsNot Nothing Then
                Marshal.ReleaseComObject(folderSynchronizer)
                folderSynchronizer = Nothing
            End If

            If mapiUtils IsNot Nothing Then
                Marshal.ReleaseComObject(mapiUtils)
                mapiUtils = Nothing
            End If
        End Try

    End Function
    Public Function get_user_root_Store_FolderID(ByRef rSession As RDOSession) As String

        Dim rAccounts As RDOAccounts = Nothing
        Dim rMailAccounts As RDOAccountOrderList = Nothing
        Dim rMailAccount As RDOAccount = Nothing
        Dim rRootFolder As RDOFolder2 = Nothing
        Dim root_folderID As String = String.Empty
        Dim exchangeStore As RDOExchangeMailboxStore = Nothing
        Dim exchangeAccount As RDOExchangeAccount = Nothing
        Dim rImapAccount As RDOIMAPAccount = Nothing
        Dim rStore As RDOStore = Nothing

        Try

            rAccounts = rSession.Accounts

            rMailAccounts = rAccounts.GetOrder(rdoAccountCategory.acMail)

            If rMailAccounts IsNot Nothing And rMailAccounts.Count > 0 Then
                rMailAccount = rMailAccounts.Item(1)


                ' Only the first mail account in the account order is used. Any non-Exchange
                ' account is cast as IMAP; for other types the cast yields Nothing, the next line
                ' throws and the catch returns an empty string.
                If rMailAccount.AccountType = rdoAccountType.atExchange Then

                    exchangeAccount = TryCast(rMailAccount, RDOExchangeAccount)

                    exchangeStore = exchangeAccount.PrimaryStore

                    rRootFolder = exchangeStore.IPMRootFolder
                    ' The same "--" separator is split apart in get_sub_folders and
                    ' sync_emails_ICS to recover the store entry ID.
                    root_folderID = exchangeStore.EntryID & "--" & rRootFolder.EntryID
                    ' This fills informationStore_data as a side effect; loop_folders uses it to
                    ' recognise the root entry.
                    informationStore_data.entry_ID = rRootFolder.EntryID
                    informationStore_data.root_store_ID = exchangeStore.EntryID
                    informationStore_data.name = LCase(rRootFolder.Name)
                Else
                    rImapAccount = TryCast(rMailAccount, RDOIMAPAccount)
                    rStore = rImapAccount.Store

                    rRootFolder = rStore.IPMRootFolder

                    root_folderID = rStore.EntryID & "--" & rRootFolder.EntryID
                    informationStore_data.entry_ID = rRootFolder.EntryID
                    informationStore_data.root_store_ID = rStore.EntryID
                    informationStore_data.name = LCase(rRootFolder.Name)

                End If

                createLogEntry(LogEntryType.Info, "store.GetRootFolder.FolderPath", rRootFolder.FolderPath, Nothing, "", "")

            Else
                createLogEntry(LogEntryType.Info, "No accounts", "", Nothing, "", "")
            End If

            createLogEntry(LogEntryType.Info, "Returning value", root_folderID, Nothing, "", "")
            Return root_folderID

        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", "", ex, "", "")
            Return root_folderID

        Finally
            If rRootFolder IsNot Nothing Then
                Marshal.ReleaseComObject(rRootFolder)
                rRootFolder = Nothing
            End If

            If exchangeStore IsNot Nothing Then

                Marshal.ReleaseComObject(exchangeStore)
                exchangeStore = Nothing
            End If

            If rStore IsNot Nothing Then
                Marshal.ReleaseComObject(rStore)
                rStore = Nothing
            End If

            If exchangeAccount IsNot Nothing Then

                Marshal.ReleaseComObject(exchangeAccount)
                exchangeAccount = Nothing
            End If
            If rImapAccount IsNot Nothing Then
                Marshal.ReleaseComObject(rImapAccount)
                rImapAccount = Nothing
            End If

            If rMailAccount IsNot Nothing Then
                Marshal.ReleaseComObject(rMailAccount)
                rMailAccount = Nothing
            End If
            If rMailAccounts IsNot Nothing Then
                Marshal.ReleaseComObject(rMailAccounts)
                rMailAccounts = Nothing
            End If

            If rAccounts IsNot Nothing Then
                Marshal.ReleaseComObject(rAccounts)
                rAccounts = Nothing
            End If

        End Try


    End Function

    Public Sub get_subfolder_data(ByRef existing_folder_list As Dictionary(Of String, folder_data), root_storeID As String, source_key As String, entryID As String, ByRef rSession As RDOSession, ByRef utils As MAPIUtils)

        Dim rFolder As RDOFolder2 = Nothing
        Dim existing_folder_data As folder_data = New folder_data()
        Dim folderSynchronizer As RDOSyncFoldersCollection = Nothing
        Dim new_folder_data As folder_data = New folder_data()


        Try


            createLogEntry(LogEntryType.Debug, "thread", Thread.CurrentThread.ManagedThreadId, Nothing, "", "")

            'Get the folder from the entryid
            Try
                createLogEntry(LogEntryType.Debug, "getting folder from ID", entryID, Nothing, "", "")
                ' A folder that cannot be opened is left out of the list for this pass.
                rFolder = rSession.GetFolderFromID(entryID, root_storeID, MAPI_BEST_ACCESS Or MAPI_NO_CACHE)

            Catch ex As Exception
                createLogEntry(LogEntryType.Warning, "error getting folder", "", ex, "", "")
                Exit Sub
            End Try

            createLogEntry(LogEntryType.Debug, "got folder", rFolder.Name, Nothing, "", "")

            If is_ignoreFolder(LCase(rFolder.Name)) Then
                Exit Sub
            End If

            ' The folder's item checkpoint is carried over so refreshing the hierarchy does not
            ' restart item sync for that folder. All other fields are rebuilt from the live
            ' folder.
            If existing_folder_list.TryGetValue(source_key, existing_folder_data) Then

                new_folder_data.item_syncData = existing_folder_data.item_syncData
                createLogEntry(LogEntryType.Debug, "folder has existing hash", new_folder_data.item_syncData, Nothing, "", "")
            End If


            new_folder_data.entry_ID = entryID
            new_folder_data.root_store_ID = root_storeID
            new_folder_data.source_key = source_key
            new_folder_data.name = LCase(rFolder.Name)

            existing_folder_list(source_key) = new_folder_data

            'create a global folder_data for Inbox
            If rFolder.EntryID = inbox_data.entry_ID Then
                createLogEntry(LogEntryType.Debug, "folder is Inbox", "", Nothing, "", "")
                inbox_data.entry_ID = entryID
                inbox_data.root_store_ID = root_storeID
                inbox_data.source_key = source_key
                inbox_data.name = LCase(rFolder.Name)


                If Not String.IsNullOrEmpty(existing_folder_data.item_syncData) Then
                    inbox_data.item_syncData = existing_folder_data.item_syncData
                End If


            ElseIf rFolder.EntryID = sentItems_data.entry_ID Then
                createLogEntry(LogEntryType.Debug, "folder is Sent Items", "", Nothing, "", "")
                sentItems_data.entry_ID = entryID
                sentItems_data.root_store_ID = root_storeID
                sentItems_data.source_key = source_key
                sentItems_data.name = LCase(rFolder.Name)


                If Not String.IsNullOrEmpty(existing_folder_data.item_syncData) Then
                    sentItems_data.item_syncData = existing_folder_data.item_syncData
                End If


            End If


        Catch ex As Exception
            createLogEntry(LogEntryType.Info, "general error", "", ex, "", "")
        Finally

            If rFolder IsNot Nothing Then
                Marshal.ReleaseComObject(rFolder)
                rFolder = Nothing
            End If

            If folderSynchronizer IsNot Nothing Then
                Marshal.ReleaseComObject(folderSynchronizer)
                folderSynchronizer = Nothing
            End If

        End Try

    End Sub

    Public Function get_existing_folder_list(Optional cloud_list_str As String = "") As Dictionary(Of String, folder_data)

        Dim existing_folder_list As Dictionary(Of String, folder_data) = New Dictionary(Of String, folder_data)


        Try


            createLogEntry(LogEntryType.Info, "thread", Thread.CurrentThread.ManagedThreadId, Nothing, "", "")
            ' Normally the local file is the source. On a forced resync the list comes from the
            ' server's sync cache instead. A missing file, an empty string or a parse error gives
            ' an empty list.
            If Not force_resync Then

                'get cache
                If File.Exists(FolderStructureFilePath) Then
                    existing_folder_list = JsonConvert.DeserializeObject(Of Dictionary(Of String, folder_data))(File.ReadAllText(FolderStructureFilePath))
                End If


            Else

                If Not String.IsNullOrEmpty(cloud_list_str) Then
                    existing_folder_list = JsonConvert.DeserializeObject(Of Dictionary(Of String, folder_data))(cloud_list_str)
                End If


            End If

            Return existing_folder_list


        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", "", ex, "", "")
            Return existing_folder_list
        End Try

    End Function

    Public Function is_ignoreFolder(folderName As String) As Boolean

        Try
            ' This is an exact match on the lowercased name. Any exception counts as not ignored,
            ' so the folder is kept.
            If ignore_folders.Any(Function(w) folderName = w.ToLower) Then
                Return True

            ElseIf Settings.BlackLists.folders IsNot Nothing AndAlso Settings.BlackLists.folders.Any(Function(w) folderName = w.ToLower) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function


    '******LOOPING THROUGH FOLDERS THAT HAVE CHANGED******
    Public Function loop_folders(ByRef rSession As RDOSession, folder_sync_data As Dictionary(Of String, folder_data), ByRef source_keys As Dictionary(Of String, Date), ByRef emails As List(Of ZenmeTroAPI.af.emailData), ByRef badEmails As ZenmeTroAPI.af.badEmails, cache_data_str As String) As Dictionary(Of String, folder_data)

        Dim rFolder As RDOFolder2 = Nothing
        Dim folder_lookup As String = " MessageClass Like 'IPM.Note%' "
        Dim syncMessages As RDOSyncMessagesCollection = Nothing

        Dim API As New ZenmeTroAPI.af()

        Dim temp_folderName As String = String.Empty

        Dim previous_folder_sync_data As Dictionary(Of String, folder_data)
        Dim updated_folder_data As folder_data
        Dim is_folder_hidden As Boolean = False
        Dim skipped_unsupported_folder As String = String.Empty

        Try

            createLogEntry(LogEntryType.Debug, "thread", Thread.CurrentThread.ManagedThreadId, Nothing, "", "")
            ' This is a working copy that is both persisted after each folder and returned. The
            ' loop reads folder_sync_data and writes only the copy, because changing a dictionary
            ' during For Each would throw. Skipped folders keep their old entry.
            previous_folder_sync_data = folder_sync_data.ToDictionary(Function(i) i.Key, Function(i) i.Value)

            ' In Inbox and Sent-only mode the folders are updated in place and returned. No
            ' per-folder cache is written here, so the checkpoints are persisted only after a
            ' successful upload.
            If Not scan_all_folders Then
                createLogEntry(LogEntryType.Info, "scan_all_folders=FALSE", "", Nothing, "", "")
                checkInbox(rSession, folder_sync_data, source_keys, emails, badEmails, API)
                checkSentItems(rSession, folder_sync_data, source_keys, emails, badEmails, API)
                If Settings.SyncRedirectFolders And has_inbox_rules Then

                    ' redirect_folder_lock makes sure only one caller checks the redirect folders
                    ' at a time.
                    SyncLock (redirect_folder_lock)
                        checkRedirectFolders(rSession, folder_sync_data, source_keys, emails, badEmails, API)
                    End SyncLock
                End If
                Return folder_sync_data
            End If

            Dim count As Integer = 0

            createLogEntry(LogEntryType.Info, "Looping folders count", folder_sync_data.Count, Nothing, "", "")

            For Each item In folder_sync_data
                Try

                    updated_folder_data = New folder_data()

                    createLogEntry(LogEntryType.Info, "Looping name / folder_id", item.Value.name & " / " & item.Key, Nothing, "", "")

                    'if the the current folder is the top of the information store set the data back to previous
                    If item.Value.entry_ID = informationStore_data.entry_ID Then
                        createLogEntry(LogEntryType.Debug, "Skipping", "top of information store", Nothing, "", "")
                        previous_folder_sync_data(item.Key) = item.Value
                        Continue For
                    End If

                    rFolder = rSession.GetFolderFromID(item.Value.entry_ID, item.Value.root_store_ID, MAPI_BEST_ACCESS Or MAPI_NO_CACHE)
                    temp_folderName = LCase(rFolder.Name)
                    createLogEntry(LogEntryType.Info, "Retrieved folder from ID", temp_folderName, Nothing, "", "")

                    'wrapping this in a try catch because it errors on public folders and we dont want those anyway
                    Try
                        Try
                            is_folder_hidden = CBool(CStr(rFolder.Fields("http://schemas.microsoft.com/mapi/proptag/0x10F4000B")))
                        Catch ex As Exception
                            is_folder_hidden = False
                        End Try

                    Catch ex As Exception
                        createLogEntry(LogEntryType.Error, "error getting is folder hidden", "", ex, "", "")
                    End Try
                    If is_folder_hidden Then
                        createLogEntry(LogEntryType.Debug, "Skipping hidden", temp_folderName, Nothing, "", "")
                        previous_folder_sync_data(item.Key) = item.Value
                        Continue For
                    End If

                    skipped_unsupported_folder = rFolder.DefaultMessageClass
                    ' An empty default message class is not skipped. Otherwise only folders whose
                    ' class starts with IPM.Note or IPM.Imap, in any case, are synced.
                    If Not String.IsNullOrWhiteSpace(skipped_unsupported_folder) AndAlso Not skipped_unsupported_folder.StartsWith("IPM.Note", StringComparison.InvariantCultureIgnoreCase) AndAlso Not skipped_unsupported_folder.StartsWith("IPM.Imap", StringComparison.InvariantCultureIgnoreCase) Then
                        createLogEntry(LogEntryType.Debug, "Skipping unsupported DefaultMessageClass", temp_folderName, Nothing, "", "")
                        previous_folder_sync_data(item.Key) = item.Value
                        Continue For
                    End If

                    ' This is a substring match, unlike the exact match in is_ignoreFolder. An
                    ' ignore entry therefore also skips every folder whose name contains it.
                    If ignore_folders.Any(Function(w) temp_folderName.Contains(w.ToLower)) Then
                        createLogEntry(LogEntryType.Debug, "Skipping ignore_folder", temp_folderName, Nothing, "", "")
                        previous_folder_sync_data(item.Key) = item.Value
                        Continue For
                    End If

                    If Settings.BlackLists.folders IsNot Nothing Then
                        If Settings.BlackLists.folders.Count > 0 Then
                            If Settings.BlackLists.folders.Any(Function(w) temp_folderName.Contains(w.ToLower)) Then
                                createLogEntry(LogEntryType.Debug, "Skipping blacklist_folder", temp_folderName, Nothing, "", "")
                                previous_folder_sync_data(item.Key) = item.Value
                                Continue For
                            End If
                        End If
                    End If


                    With rFolder.ExchangeSynchronizer
                        With .IncludeSyncProperties
                            .Clear()
                            .Add(Consts.MAPI_PR_ENTRYID)
                            .Add(Consts.MAPI_PR_SUBJECT_W)
                            .Add(Consts.MAPI_PR_SOURCE_KEY)
                            .Add(Consts.MAPI_PR_CHANGE_KEY)
                            .Add(Consts.MAPI_PR_LAST_MODIFICATION_TIME)
                            .Add(Consts.MAPI_PR_CLIENT_SUBMIT_TIME)
                            .Add(Consts.MAPI_PR_MESSAGE_DELIVERY_TIME)
                        End With

                        syncMessages = .SyncItems(item.Value.item_syncData, folder_lookup)

                    End With

                    createLogEntry(LogEntryType.Info, "Extracting email IDs from folder", temp_folderName & ":" & syncMessages.Count, Nothing, "", "")
                    loop_emails(syncMessages, item.Key, emails, badEmails, source_keys, API)

                    ' The folder's new item checkpoint is stored only after the collected IDs are
                    ' on disk. If the checkpoint were saved first and the run then stopped, the
                    ' next sync would start past those messages and they would never be collected
                    ' again.
                    If save_emailIDs_cache_local(JsonConvert.SerializeObject(source_keys)) Then

                        updated_folder_data.item_syncData = syncMessages.SyncData
                        updated_folder_data.entry_ID = item.Value.entry_ID
                        updated_folder_data.root_store_ID = item.Value.root_store_ID
                        updated_folder_data.source_key = item.Value.source_key
                        updated_folder_data.folder_syncData = item.Value.folder_syncData
                        updated_folder_data.name = item.Value.name

                        previous_folder_sync_data(item.Key) = updated_folder_data
                        ' The whole working copy is written, including folders not yet visited
                        ' with their previous checkpoints. A stop after any folder leaves a
                        ' consistent file.
                        save_folder_cache(JsonConvert.SerializeObject(previous_folder_sync_data))
                        save_cache_data(cache_data_str)
                    End If
                    updated_folder_data = Nothing

                Catch ex As Exception
                    createLogEntry(LogEntryType.Error, "error looping folders", "", ex, "", "")
                    createLogEntry(LogEntryType.Warning, "error folder", item.Value.name, Nothing, "", "")
                    ' Rethrowing ends the whole loop. The caller then sets reset_folder_list so
                    ' the next run rebuilds the hierarchy.
                    Throw
                Finally
                    If rFolder IsNot Nothing Then
                        Marshal.ReleaseComObject(rFolder)
                        rFolder = Nothing
                    End If

                    updated_folder_data = Nothing

                    If syncMessages IsNot Nothing Then
                        Marshal.ReleaseComObject(syncMessages)
                        syncMessages = Nothing
                    End If
                End Try

                ' Continue For jumps past this point, so skipped folders neither advance the
                ' progress count nor trigger the CanSync check.
                count = count + 1

                If count Mod 5 = 0 Then
                    createLogEntry(LogEntryType.Info, "SyncFolder extract emailID loop progress", count & " / " & folder_sync_data.Count, Nothing, "", "")
                    update_progress(API, "ics", folder_sync_data.Count - count, folder_sync_data.Count, -1, -1, Date.MinValue, Date.MinValue)
                End If
                ' The message text is the signal that sync_emails_ICS matches to stop without
                ' uploading.
                If Not CanSync Then Throw New Exception("is_allowed_to_sync=false")
            Next

            If IsNothing(previous_folder_sync_data) Then
                previous_folder_sync_data = New Dictionary(Of String, folder_data)
                createLogEntry(LogEntryType.Warning, "folder_data was null", "", Nothing, "", "")
            End If

            Return previous_folder_sync_data


        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", "", ex, "", "")
            Throw
        End Try

    End Function

    Public Sub checkInbox(ByRef rSession As RDOSession, ByRef folder_sync_data As Dictionary(Of String, folder_data), ByRef source_keys As Dictionary(Of String, Date), ByRef emails As List(Of ZenmeTroAPI.af.emailData), ByRef badEmails As ZenmeTroAPI.af.badEmails, ByRef ZenmeTroAPI As ZenmeTroAPI.af)

        Dim rFolder As RDOFolder2 = Nothing
        Dim folder_lookup As String = " MessageClass LIKE 'IPM.Note%' "
        Dim syncMessages As RDOSyncMessagesCollection = Nothing
        Dim folderName As String = String.Empty
        Dim updated_folder_data As folder_data


        Try
            createLogEntry(LogEntryType.Info, "Scanning Inbox", "", Nothing, "", "")
            updated_folder_data = New folder_data()

            rFolder = rSession.GetFolderFromID(inbox_data.entry_ID, inbox_data.root_store_ID, MAPI_BEST_ACCESS Or MAPI_NO_CACHE)

            folderName = LCase(rFolder.Name)
            createLogEntry(LogEntryType.Info, "Extracting email IDs from folder", folderName, Nothing, "", "")
            With rFolder.ExchangeSynchronizer
                With .IncludeSyncProperties
                    .Clear()
                    .Add(Consts.MAPI_PR_ENTRYID)
                    .Add(Consts.MAPI_PR_SUBJECT_W)
                    .Add(Consts.MAPI_PR_SOURCE_KEY)
                    .Add(Consts.MAPI_PR_CHANGE_KEY)
                    .Add(Consts.MAPI_PR_LAST_MODIFICATION_TIME)
                    .Add(Consts.MAPI_PR_CLIENT_SUBMIT_TIME)
                    .Add(Consts.MAPI_PR_MESSAGE_DELIVERY_TIME)
                End With


                ' The Inbox source key must already be in the folder list. Otherwise the lookup
                ' throws and the rethrow aborts loop_folders.
                syncMessages = .SyncItems(folder_sync_data(inbox_data.source_key).item_syncData, folder_lookup)
            End With
            ' Unlike loop_folders, no ID cache is written here before the checkpoint advances in
            ' memory.
            loop_emails(syncMessages, inbox_data.source_key, emails, badEmails, source_keys, ZenmeTroAPI)
            updated_folder_data.item_syncData = syncMessages.SyncData
            updated_folder_data.entry_ID = folder_sync_data(inbox_data.source_key).entry_ID
            updated_folder_data.root_store_ID = folder_sync_data(inbox_data.source_key).root_store_ID
            updated_folder_data.source_key = folder_sync_data(inbox_data.source_key).source_key
            updated_folder_data.folder_syncData = folder_sync_data(inbox_data.source_key).folder_syncData
            updated_folder_data.name = folder_sync_data(inbox_data.source_key).name
            folder_sync_data(inbox_data.source_key) = updated_folder_data
            updated_folder_data = Nothing

        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", "", ex, "", "")
            Throw
        Finally
            If rFolder IsNot Nothing Then
                Marshal.ReleaseComObject(rFolder)
                rFolder = Nothing
            End If

            updated_folder_data = Nothing

            If syncMessages IsNot Nothing Then
                Marshal.ReleaseComObject(syncMessages)
                syncMessages = Nothing
            End If
        End Try
    End Sub

    Public Sub checkSentItems(ByRef rSession As RDOSession, ByRef folder_sync_data As Dictionary(Of String, folder_data), ByRef source_keys As Dictionary(Of String, Date), ByRef emails As List(Of ZenmeTroAPI.af.emailData), ByRef badEmails As ZenmeTroAPI.af.badEmails, ByRef ZenmeTroAPI As ZenmeTroAPI.af)

        Dim rFolder As RDOFolder2 = Nothing
        Dim folder_lookup As String = " MessageClass LIKE 'IPM.Note%' "
        Dim syncMessages As RDOSyncMessagesCollection = Nothing
        Dim folderName As String = String.Empty
        Dim updated_folder_data As folder_data


        Try
            createLogEntry(LogEntryType.Info, "Scanning Sent Items", "", Nothing, "", "")
            updated_folder_data = New folder_data()

            rFolder = rSession.GetFolderFromID(sentItems_data.entry_ID, sentItems_data.root_store_ID, MAPI_BEST_ACCESS Or MAPI_NO_CACHE)

            folderName = LCase(rFolder.Name)
            createLogEntry(LogEntryType.Info, "Extracting email IDs from folder", folderName, Nothing, "", "")

            With rFolder.ExchangeSynchronizer
                With .IncludeSyncProperties
                    .Clear()
                    .Add(Consts.MAPI_PR_ENTRYID)
                    .Add(Consts.MAPI_PR_SUBJECT_W)
                    .Add(Consts.MAPI_PR_SOURCE_KEY)
                    .Add(Consts.MAPI_PR_CHANGE_KEY)
                    .Add(Consts.MAPI_PR_LAST_MODIFICATION_TIME)
                    .Add(Consts.MAPI_PR_CLIENT_SUBMIT_TIME)
                    .Add(Consts.MAPI_PR_MESSAGE_DELIVERY_TIME)
                End With

                syncMessages = .SyncItems(folder_sync_data(sentItems_data.source_key).item_syncData, folder_lookup)
            End With
            loop_emails(syncMessages, sentItems_data.source_key, emails, badEmails, source_keys, ZenmeTroAPI)
            updated_folder_data.item_syncData = syncMessages.SyncData
            updated_folder_data.entry_ID = folder_sync_data(sentItems_data.source_key).entry_ID
            updated_folder_data.root_store_ID = folder_sync_data(sentItems_data.source_key).root_store_ID
            updated_folder_data.source_key = folder_sync_data(sentItems_data.source_key).source_key
            updated_folder_data.folder_syncData = folder_sync_data(sentItems_data.source_key).folder_syncData
            updated_folder_data.name = folder_sync_data(sentItems_data.source_key).name
            folder_sync_data(sentItems_data.source_key) = updated_folder_data
            updated_folder_data = Nothing

        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", "", ex, "", "")
            Throw
        Finally
            If rFolder IsNot Nothing Then
                Marshal.ReleaseComObject(rFolder)
                rFolder = Nothing
            End If

            updated_folder_data = Nothing

            If syncMessages IsNot Nothing Then
                Marshal.ReleaseComObject(syncMessages)
                syncMessages = Nothing
            End If
        End Try
    End Sub
    Public Sub checkRedirectFolders(ByRef rSession As RDOSession, ByRef folder_sync_data As Dictionary(Of String, folder_data), ByRef source_keys As Dictionary(Of String, Date), ByRef emails As List(Of ZenmeTroAPI.af.emailData), ByRef badEmails As ZenmeTroAPI.af.badEmails, ByRef ZenmeTroAPI As ZenmeTroAPI.af)

        Dim rFolder As RDOFolder2 = Nothing
        Dim folder_lookup As String = " MessageClass LIKE 'IPM.Note%' "
        Dim syncMessages As RDOSyncMessagesCollection = Nothing
        Dim temp_folderName As String = String.Empty
        Dim updated_folder_data As folder_data

        Try
            createLogEntry(LogEntryType.Info, "Scanning Redirect Folders", "", Nothing, "", "")

            For Each folderSourceKey In redirect_folders(CStr(2))

                Try
                    updated_folder_data = New folder_data()

                    ' Redirect folders are opened in the Inbox's store, not in the store recorded
                    ' for the folder.
                    rFolder = rSession.GetFolderFromID(folder_sync_data(folderSourceKey).entry_ID, inbox_data.root_store_ID, MAPI_BEST_ACCESS Or MAPI_NO_CACHE)

                    temp_folderName = LCase(rFolder.Name)

                    Dim skipped_unsupported_folder As String = rFolder.DefaultMessageClass
                    If Not String.IsNullOrWhiteSpace(skipped_unsupported_folder) Then
                        If (Not skipped_unsupported_folder.StartsWith("IPM.Note", StringComparison.InvariantCultureIgnoreCase) And Not skipped_unsupported_folder.StartsWith("IPM.Imap", StringComparison.InvariantCultureIgnoreCase)) OrElse ignore_folders.Any(Function(w) temp_folderName.Contains(w.ToLower)) Then
                            createLogEntry(LogEntryType.Debug, "Skipping", temp_folderName, Nothing, "", "")
                            Continue For
                        End If
                    End If

                    If Settings.BlackLists.folders IsNot Nothing Then
                        If Settings.BlackLists.folders.Count > 0 Then
                            ' An empty folder name counts as blacklisted, but only while the
                            ' blacklist has entries.
                            If String.IsNullOrEmpty(temp_folderName) OrElse Settings.BlackLists.folders.Any(Function(w) temp_folderName.Contains(w.ToLower)) Then
                                createLogEntry(LogEntryType.Debug, "Blacklisted", temp_folderName, Nothing, "", "")
                                Continue For
                            End If

                        End If
                    End If


                    With rFolder.ExchangeSynchronizer
                        With .IncludeSyncProperties
                            .Clear()
                            .Add(Consts.MAPI_PR_ENTRYID)
                            .Add(Consts.MAPI_PR_SUBJECT_W)
                            .Add(Consts.MAPI_PR_SOURCE_KEY)
                            .Add(Consts.MAPI_PR_CHANGE_KEY)
                            .Add(Consts.MAPI_PR_LAST_MODIFICATION_TIME)
                            .Add(Consts.MAPI_PR_CLIENT_SUBMIT_TIME)
                            .Add(Consts.MAPI_PR_MESSAGE_DELIVERY_TIME)
                        End With


                        syncMessages = .SyncItems(folder_sync_data(folderSourceKey).item_syncData, folder_lookup)
                    End With
                    createLogEntry(LogEntryType.Info, "Extracting email IDs from folder", temp_folderName & ":" & syncMessages.Count, Nothing, "", "")
                    ' Here the key prefix is the folder's entry ID, not its source key. Only the
                    ' part after "--" is read when uploading, so the prefix does not affect which
                    ' message is fetched.
                    loop_emails(syncMessages, folder_sync_data(folderSourceKey).entry_ID, emails, badEmails, source_keys, ZenmeTroAPI)

                    If save_emailIDs_cache_local(JsonConvert.SerializeObject(source_keys)) Then
                        updated_folder_data.item_syncData = syncMessages.SyncData
                        updated_folder_data.entry_ID = folder_sync_data(folderSourceKey).entry_ID
                        updated_folder_data.root_store_ID = folder_sync_data(folderSourceKey).root_store_ID
                        updated_folder_data.source_key = folder_sync_data(folderSourceKey).source_key
                        updated_folder_data.folder_syncData = folder_sync_data(folderSourceKey).folder_syncData
                        updated_folder_data.name = folder_sync_data(folderSourceKey).name
                        folder_sync_data(folderSourceKey) = updated_folder_data

                    End If
                    updated_folder_data = Nothing

                Catch ex As Exception
                    ' Redirect folders missing from the folder list are logged as info and
                    ' skipped, not treated as errors.
                    If ex.HResult = -2146232969 OrElse ex.Message.Contains("The given key was not present in the dictionary.") Then
                        createLogEntry(LogEntryType.Info, "Redirect folder doesn't exist", "", ex, "", "")
                    Else
                        createLogEntry(LogEntryType.Error, "error looping folders", "", ex, "", "")
                    End If

                Finally
                    If rFolder IsNot Nothing Then
                        Marshal.ReleaseComObject(rFolder)
                        rFolder = Nothing
                    End If

                    updated_folder_data = Nothing

                    If syncMessages IsNot Nothing Then
                        Marshal.ReleaseComObject(syncMessages)
                        syncMessages = Nothing
                    End If
                End Try
            Next

        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", "", ex, "", "")
            Throw
        Finally
            If rFolder IsNot Nothing Then
                Marshal.ReleaseComObject(rFolder)
                rFolder = Nothing
            End If

            updated_folder_data = Nothing

        End Try

    End Sub


    Public Sub loop_emails(SyncItems As RDOSyncMessagesCollection, folder_source_key_str As String, ByRef emails As List(Of ZenmeTroAPI.af.emailData), ByRef badEmails As ZenmeTroAPI.af.badEmails, ByRef source_keys As Dictionary(Of String, Date), ZenmeTroAPI As ZenmeTroAPI.af)

        Dim Item As RDOSyncMessageItem = Nothing
        Dim count As Integer = 0

        Try

            createLogEntry(LogEntryType.Debug, "thread", Thread.CurrentThread.ManagedThreadId, Nothing, "", "")
            If SyncItems.Count > 0 Then
                For n As Integer = 1 To SyncItems.Count
                    Item = SyncItems.Item(n)
                    Try

                        count = count + 1
                        If count Mod 100 = 0 Then
                            createLogEntry(LogEntryType.Info, "loop syncItems progress count", count & " / " & SyncItems.Count, Nothing, "", "")
                        End If


                        If Item.Kind = rdoSyncKind.sdkNewOrChangedItem Then
                            ' Only messages reported as new are collected. Changes to existing
                            ' messages, and deletions, are ignored.
                            If Item.IsNewMessage Then

                                'switched to last modification time as we no longer care about when the email is moved
                                If Item.LastModificationTime >= lastEmailSyncTime Then
                                    get_sourceKey_SyncMessageItem(Item, folder_source_key_str, Item.LastModificationTime, source_keys)
                                End If
                            End If

                        End If

                    Catch ex As Exception
                        createLogEntry(LogEntryType.Error, "error looping emails", "", ex, "", "")


                    Finally
                        If Item IsNot Nothing Then
                            Marshal.ReleaseComObject(Item)
                            Item = Nothing
                        End If
                    End Try

                Next


            End If

        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", "", ex, "", "")

        End Try

    End Sub

    Public Sub process_SyncMessageItem(Item As IRDOSyncMessageItem, ByRef emails As List(Of ZenmeTroAPI.af.emailData), ByRef badEmails As ZenmeTroAPI.af.badEmails, temp_lastEmailSyncTime As Date)

        Dim rMessage As RDOMail = Nothing
        Dim email_data As New temp_email_data

        Try
            rMessage = Item.Item

            If Not DebuggingFlags.SYNC_NO_EXTRACT_DATA Then
                email_data = extract_data(rMessage, False)
            Else
                createLogEntry(LogEntryType.Info, "DebuggingFlags.SYNC_NO_EXTRACT_DATA", DebuggingFlags.SYNC_NO_EXTRACT_DATA, Nothing, "", "")
            End If

            If Not DebuggingFlags.SYNC_NO_PROCESS_DATA Then
                process_email_data(email_data, emails, badEmails, temp_lastEmailSyncTime, False)
            Else
                createLogEntry(LogEntryType.Info, "DebuggingFlags.SYNC_NO_PROCESS_DATA", DebuggingFlags.SYNC_NO_PROCESS_DATA, Nothing, "", "")
            End If

            email_data = Nothing

        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "looping emails", "", ex, "", "")

        Finally
            email_data = Nothing
            If rMessage IsNot Nothing Then
                Marshal.ReleaseComObject(rMessage)
                rMessage = Nothing
            End If
        End Try


    End Sub



    Public Sub get_sourceKey_SyncMessageItem(Item As IRDOSyncMessageItem, folder_source_key_str As String, timestamp As Date, ByRef source_keys As Dictionary(Of String, Date))

        Try
            ' The key form is "<folder key>--<message entry ID>". Only the part after "--" is read
            ' back in loop_email_ids. Assigning through the indexer overwrites a duplicate with
            ' the newer timestamp instead of throwing.
            source_keys(folder_source_key_str & "--" & Item.EntryID) = timestamp

        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "looping emails", "", ex, "", "")


        End Try

    End Sub

    Public Sub upload_emails(ByRef rSession As RDOSession, source_keys As Dictionary(Of String, Date), new_folder_sync_data As String, storeID As String, temp_lastEmailSyncTime As Date, cache_data_str As String)

        Dim emails As List(Of ZenmeTroAPI.af.emailData) = New List(Of ZenmeTroAPI.af.emailData)
        Dim badEmails As New ZenmeTroAPI.af.badEmails


        Try
            createLogEntry(LogEntryType.Info, "thread", Thread.CurrentThread.ManagedThreadId, Nothing, "", "")
            If loop_email_ids(rSession, source_keys, storeID, emails, badEmails, temp_lastEmailSyncTime, cache_data_str, False) Then
                ' The folder list is persisted only after a successful upload. On failure, the
                ' email ID cache and cache record written during the loop let the next run resume.
                save_folder_cache(new_folder_sync_data)
                getLastSyncTracker = False
            Else
                createLogEntry(LogEntryType.Error, "Email upload failed", "", Nothing, "", "")
                ' Set so the next getLastSync call carries the tracker flag again after a failed
                ' upload.
                getLastSyncTracker = True
            End If


        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", "", ex, "", "")
            getLastSyncTracker = True

        End Try

    End Sub

    Public Sub upload_cached_emails(ByRef rSession As RDOSession, source_keys As Dictionary(Of String, Date), storeID As String, temp_lastEmailSyncTime As Date, cache_data_str As String)

        Dim emails As List(Of ZenmeTroAPI.af.emailData) = New List(Of ZenmeTroAPI.af.emailData)
        Dim badEmails As New ZenmeTroAPI.af.badEmails


        Try
            createLogEntry(LogEntryType.Info, "thread", Thread.CurrentThread.ManagedThreadId, Nothing, "", "")
            If loop_email_ids(rSession, source_keys, storeID, emails, badEmails, temp_lastEmailSyncTime, cache_data_str, True) Then
                getLastSyncTracker = False
            Else
                createLogEntry(LogEntryType.Error, "Cached email upload failed", "", Nothing, "", "")
                getLastSyncTracker = True
            End If


        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", "", ex, "", "")

        End Try

    End Sub

    Public Function loop_email_ids(ByRef rSession As RDOSession, source_keys As Dictionary(Of String, Date), storeID As String, ByRef emails As List(Of ZenmeTroAPI.af.emailData), ByRef badEmails As ZenmeTroAPI.af.badEmails, temp_lastEmailSyncTime As Date, cache_data_str As String, Optional is_cache_sync As Boolean = False) As Boolean


        Dim rMessage As RDOMail = Nothing
        Dim email_data As New temp_email_data
        Dim rStore As RDOExchangeMailboxStore = Nothing
        Dim API As New ZenmeTroAPI.af
        Dim count As Integer = 0
        Dim MAPI_network_err_count As Integer = 0
        Dim MAPI_not_found As Integer = 0
        'we store emails to delete in dictionaries so we dont modify the collection while looping thorugh it
        Dim sort_keys_temp As Dictionary(Of String, Date)
        Dim dict_defenderKeys As New Dictionary(Of String, String)

        Try

            createLogEntry(LogEntryType.Info, "thread", Thread.CurrentThread.ManagedThreadId, Nothing, "", "")
            sort_keys_temp = source_keys.ToDictionary(Function(j) j.Key, Function(j) j.Value)

            If Not DebuggingFlags.SYNC_NO_GET_STORE Then
                rStore = get_exchange_store(rSession, storeID)
            Else
                createLogEntry(LogEntryType.Info, "DebuggingFlags.SYNC_NO_GET_STORE", DebuggingFlags.SYNC_NO_GET_STORE, Nothing, "", "")
            End If

            ' An empty key set still updates the last-search record. A full scan with nothing to
            ' upload counts as a completed startup sync.
            If source_keys.Count = 0 Then
                createLogEntry(LogEntryType.Info, "no new emails to upload", "", Nothing, "", "")

                update_last_search(badEmails, API)


                If scan_all_folders Then
                    startup_sync_done = True
                    moreToSyncFlag = False
                End If

                Return True
            End If

            createLogEntry(LogEntryType.Info, "new emails to upload", source_keys.Count, Nothing, "", "")

            ' For maximum fluidity of mapi connection
            Dim ordered_keys = From pair In source_keys Order By pair.Value
            ' Ascending by timestamp, so the oldest messages are uploaded first. The first and
            ' last values of the ordering give the time span reported in progress.
            Dim sorted_keys = ordered_keys.ToDictionary(Function(p) p.Key, Function(p) p.Value)

            createLogEntry(LogEntryType.Info, "Skip Polling Setting Enabled", Settings.SkipPollerForUploads, Nothing, "", "")

            For Each keySet In sorted_keys
                Try

                    Dim mus As MailUploadStatus = MailUploadStatus.DenyUpload

                    count = count + 1
                    ' At every hundredth message both sleeps run. For example, item 100 waits
                    ' cpu_long_wait and then cpu_short_wait, while items 10 to 90 wait only
                    ' cpu_short_wait.
                    If count Mod 100 = 0 Then
                        createLogEntry(LogEntryType.Info, "row count", count & " / " & source_keys.Count, Nothing, "", "")

                        update_progress(API, "ics", -1, -1, source_keys.Count - count, source_keys.Count, ordered_keys.First.Value, ordered_keys.Last.Value)
                        Thread.Sleep(cpu_long_wait)
                    End If

                    If count Mod 10 = 0 Then
                        Thread.Sleep(cpu_short_wait)

                    End If

                    If Not DebuggingFlags.SYNC_NO_RETRIEVE_ITEM Then

                        Try
                            rMessage = rStore.GetMessageFromID(Split(keySet.Key, "--")(1),)
                        Catch ex As Exception
                            ' A key whose message cannot be opened is dropped from the remaining
                            ' set, so it is not retried in later runs.
                            sort_keys_temp.Remove(keySet.Key)
                            Throw
                        End Try
                    Else
                        createLogEntry(LogEntryType.Info, "DebuggingFlags.SYNC_NO_RETRIEVE_ITEM", DebuggingFlags.SYNC_NO_RETRIEVE_ITEM, Nothing, "", "")
                    End If

                    If Not DebuggingFlags.SYNC_NO_EXTRACT_DATA Then
                        email_data = extract_data(rMessage, False)
                    Else
                        createLogEntry(LogEntryType.Info, "DebuggingFlags.SYNC_NO_EXTRACT_DATA", DebuggingFlags.SYNC_NO_EXTRACT_DATA, Nothing, "", "")
                    End If

                    If Not DebuggingFlags.SYNC_NO_PROCESS_DATA Then
                        mus = process_email_data(email_data, emails, badEmails, temp_lastEmailSyncTime, False)
                    Else
                        createLogEntry(LogEntryType.Info, "DebuggingFlags.SYNC_NO_PROCESS_DATA", DebuggingFlags.SYNC_NO_PROCESS_DATA, Nothing, "", "")
                    End If

                    If Settings.HasInboundCheck Then
                        If Not DebuggingFlags.NO_DEFENDER_CHECK Then
                            ' mus starts as DenyUpload. When processing is skipped by the debug
                            ' flag, the message is therefore marked resolved rather than queued.
                            If mus = MailUploadStatus.Uploaded Then
                                If Not Settings.SkipPollerForUploads Then
                                    AddEmailStatusKey(rMessage, dict_defenderKeys, email_data.entryID, email_data.email_unique_email_id)
                                End If
                            ElseIf mus = MailUploadStatus.DenyUpload Then
                                SetEmailResolvedStatus(rMessage, email_data.email_unique_email_id)
                            End If
                        End If
                    End If

                    ' A key is removed only once its message has been handled. The remaining keys
                    ' are what is written back after each batch. Keys whose extract or processing
                    ' threw earlier in this iteration stay in the dictionary and are retried next
                    ' run.
                    sort_keys_temp.Remove(keySet.Key)

                    If emails Is Nothing Then Continue For

                    ' Batches are sent once the list reaches uploadLimit. A failed upload returns
                    ' False straight away, so the caches stay at the last successful batch
                    ' boundary.
                    If emails.Count >= uploadLimit Then

                        createLogEntry(LogEntryType.Info, "emails to upload inside loop", emails.Count, Nothing, "", "")
                        If Not uploadEmails(emails, badEmails, API, "ics", False) Then
                            Return False
                        End If
                        If Settings.HasInboundCheck Then
                            If Not DebuggingFlags.NO_DEFENDER_CHECK Then
                                ' Keys are handed to the poller only after their batch uploaded
                                ' successfully. Resolved keys from a failed batch are never
                                ' queued.
                                AddinModule.TEmailStatusPoller.AddRangeToQueue(dict_defenderKeys)
                                dict_defenderKeys.Clear()
                            End If
                        End If


                        ' Written only after the batch upload succeeded, so the file always
                        ' matches the last uploaded batch boundary. If the run stops mid-batch,
                        ' the next run resumes with the keys that were not yet uploaded.
                        If Not save_emailIDs_cache_local(JsonConvert.SerializeObject(sort_keys_temp)) Then
                            createLogEntry(LogEntryType.Info, "Unable to cache progress", emails.Count, Nothing, "", "")
                        End If

                        save_cache_data(cache_data_str)

                        badEmails = Nothing

                    End If

                Catch ex As Exception

                    If ex.Message.Contains("MAPI_E_NETWORK_ERROR") Then
                        MAPI_network_err_count = MAPI_network_err_count + 1
                        createLogEntry(LogEntryType.Warning, "MAPI Network error prevented connection to exchange", "", ex, "", "")
                        ' The counter is never reset within a call. The hundred-and-first network
                        ' error across all keys ends the whole upload, and the outer catch returns
                        ' False.
                        If MAPI_network_err_count > 100 Then
                            'if we got this error more than 100 times in the session, abort syncing until the next time
                            Throw
                        End If
                    ElseIf ex.Message.Contains("MAPI_E_NOT_FOUND") Then
                        MAPI_not_found = MAPI_not_found + 1
                        createLogEntry(LogEntryType.Warning, "Email not found likely moved to another folder or deleted during sync", "", ex, "", "")
                        ' Every eleventh not-found error pauses one second and restarts the count.
                        ' For example, errors 11 and 22 each cause a pause.
                        If MAPI_not_found > 10 Then
                            MAPI_not_found = 0
                            Thread.Sleep(1000)
                        End If
                    Else
                        createLogEntry(LogEntryType.Error, "error looping email IDs", MAPI_network_err_count, ex, "", "")
                    End If


                Finally
                    If rMessage IsNot Nothing Then
                        Marshal.ReleaseComObject(rMessage)
                        rMessage = Nothing
                    End If
                    email_data = Nothing
                End Try

                ' CanSync is checked after each message. Returning here keeps the caches as they
                ' were at the last batch boundary.
                If Not CanSync Then
                    Return False
                End If

            Next

            If emails.Count > 0 Then
                createLogEntry(LogEntryType.Info, "emails to upload after loop", emails.Count, Nothing, "", "")
                If Not uploadEmails(emails, badEmails, API, "ics", False) Then
                    Return False
                End If
                If Settings.HasInboundCheck Then
                    If Not DebuggingFlags.NO_DEFENDER_CHECK Then
                        AddinModule.TEmailStatusPoller.AddRangeToQueue(dict_defenderKeys)
                        dict_defenderKeys.Clear()
                    End If
                End If
            End If


            ' Normally this writes whatever keys failed during the loop, so they are retried next
            ' run. When every key succeeded, it writes an empty dictionary.
            If Not save_emailIDs_cache_local(JsonConvert.SerializeObject(sort_keys_temp)) Then
                createLogEntry(LogEntryType.Info, "Unable to cache progress", emails.Count, Nothing, "", "")
            End If

            save_cache_data(cache_data_str)
            badEmails = Nothing

            ' Only a full scan outside a cache resume clears moreToSyncFlag and marks the startup
            ' sync as done.
            If scan_all_folders And Not is_cache_sync Then
                moreToSyncFlag = False
            End If

            update_last_search(badEmails, API)

            ' With the cache record deleted, the next run reads a default record whose type is not
            ' "uploading", so the resume branch is not taken.
            delete_cache_data()

            If scan_all_folders And Not is_cache_sync Then
                startup_sync_done = True
            End If

            Return True
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "looping emails", "", ex, "", "")

            Return False
        Finally

            email_data = Nothing

            If rStore IsNot Nothing Then

                Marshal.ReleaseComObject(rStore)
                rStore = Nothing
            End If

        End Try


    End Function

    Public Function get_exchange_store(ByRef rsession As RDOSession, storeID As String) As RDOExchangeMailboxStore

        Dim store As RDOExchangeMailboxStore = Nothing

        Try
            createLogEntry(LogEntryType.Info, "thread", Thread.CurrentThread.ManagedThreadId, Nothing, "", "")


            store = rsession.GetStoreFromID(storeID)

        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", "", ex, "", "")

        End Try

        ' Nothing is returned when the lookup fails, and every later message fetch then throws.
        Return store

    End Function


    Public Sub save_folder_cache(cloud_list_str As String)

        save_folder_cache_local(cloud_list_str)
        save_folder_cache_cloud(cloud_list_str)

    End Sub
    Public Sub save_folder_cache_local(cloud_list_str As String)

        Try

            My.Computer.FileSystem.WriteAllText(FolderStructureFilePath, cloud_list_str, False)
            ' A failed write leaves force_resync set, so the next run forces a resync again.
            force_resync = False

        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "Unable to save folder cache", "", ex, "", "")


        End Try

    End Sub
    Public Sub save_folder_cache_cloud(cloud_list_str As String)

    End Sub


    Public Function delete_folder_cache() As Boolean

        Try
            ' A missing file counts as successfully deleted.
            If File.Exists(FolderStructureFilePath) Then
                File.Delete(FolderStructureFilePath)
            End If

            Return True

        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", "", ex, "", "")
            Return False


        End Try

    End Function
    Public Function save_emailIDs_cache_local(emailID_list_str As String) As Boolean
        Try

            My.Computer.FileSystem.WriteAllText(EmailIdCacheFilePath, emailID_list_str, False)
            ' The flag clears on the first successful write, so a forced resync is requested from
            ' this run's first processed folder onward.
            force_resync = False
            Return True

        Catch ex As Exception
            Return False

        End Try


    End Function

    Public Function get_cache_emailIDs() As Dictionary(Of String, Date)
        Dim cached_emailIDs As New Dictionary(Of String, Date)
        Try
            If File.Exists(EmailIdCacheFilePath) Then
                cached_emailIDs = JsonConvert.DeserializeObject(Of Dictionary(Of String, Date))(File.ReadAllText(EmailIdCacheFilePath))
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", "", ex, "", "")
            ' An unreadable ID cache is deleted so the next run does not fail on it again.
            If Not delete_cache_emailIDs() Then createLogEntry(LogEntryType.Error, "Failed to delete cached email ids", "", Nothing, "", "")
        End Try

        ' A file containing JSON null deserializes to Nothing, which is replaced here by an empty
        ' dictionary.
        If IsNothing(cached_emailIDs) Then
            cached_emailIDs = New Dictionary(Of String, Date)
        End If

        Return cached_emailIDs
    End Function

    Public Function delete_cache_emailIDs() As Boolean
        Try
            If File.Exists(EmailIdCacheFilePath) Then
                File.Delete(EmailIdCacheFilePath)
            End If
            Return True
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", "", ex, "", "")
            Return False
        End Try
    End Function

    Public Function save_cache_data(data As String) As Boolean
        Try
            My.Computer.FileSystem.WriteAllText(EmailDataCacheFilePath, data, False)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function get_cache_data() As cache_data
        Dim existing_data As New cache_data
        Try
            If File.Exists(EmailDataCacheFilePath) Then
                existing_data = JsonConvert.DeserializeObject(Of cache_data)(File.ReadAllText(EmailDataCacheFilePath))
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", "", ex, "", "")
        End Try
        ' A missing or unreadable file yields a default record whose type is Nothing, so no resume
        ' branch is taken.
        Return existing_data
    End Function

    Public Function delete_cache_data() As Boolean
        Try
            If File.Exists(EmailDataCacheFilePath) Then
                File.Delete(EmailDataCacheFilePath)
            End If
            Return True
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", "", ex, "", "")
            Return False
        End Try
    End Function


End Module
