' Runs a background loop that waits for internet connectivity and a sync signal, then collects the
' entry IDs of mail items in the current time window and queues them on the shared onboarding
' upload worker. Run drives the loop, and syncEmails performs one pass. Each pass first calls
' getLastSyncData, which asks the server for the last sync point, updates the shared
' lastEmailSyncTime, moreToSyncFlag and window fields and returns a filter. It then calls
' GetSyncMethod, which depends on that updated time, and fetches IDs through runEntryIDSearch or
' the ICS queue. An empty pass with moreToSyncFlag set sends EmailSyncStart to move on to the next
' window.
Imports System.Threading
Imports Zenbetra.Common.Logging
Imports Zenbetra.Common.Extensions
Imports Zenbetra.MAPI
Imports App.Metrics
Imports App.Metrics.Counter
Imports Newtonsoft.Json

Public Class EmailSyncDaemon

    ''' <summary>
    ''' Set to True by SetSyncingFlags before every sync pass started from Run; nothing shown here
    ''' sets it back to False.
    ''' </summary>
    Private Shared _fullSync As Boolean

    ''' <summary>
    ''' Read by syncEmails to clear the onboarding queues and passed to the ICS fetch; it is reset
    ''' to False by ForceResync(False) once a pass gets past the method Select.
    ''' </summary>
    Private Shared _forceResync As Boolean = False
    Private Shared ReadOnly _forceResyncLock As Object = New Object
    ''' <summary>
    ''' Incremented once per pass by the number of entry IDs queued, so it counts queued items
    ''' rather than uploaded ones.
    ''' </summary>
    Public Shared SyncMailCounter As New CounterOptions() With {.Name = "Sync Email Count", .MeasurementUnit = Unit.Items}

    ''' <summary>
    ''' Writes the flag under _forceResyncLock so callers on other threads set it one at a time.
    ''' </summary>
    Public Shared Sub ForceResync(value As Boolean)
        SyncLock _forceResyncLock
            EmailSyncDaemon._forceResync = value
        End SyncLock
    End Sub

    Public Shared Property FullSync As Boolean
        Get
            Return _fullSync
        End Get
        Set(value As Boolean)
            _fullSync = value
        End Set
    End Property


    ''' <summary>
    ''' Recomputed on every read, so it follows the current offline settings and lastEmailSyncTime;
    ''' when GetSyncMethod returns "ics" the value is "new_syncing_ics".
    ''' </summary>
    Public Shared ReadOnly Property SyncMethodString As String
        Get
            Return $"{"new_syncing"}_{GetSyncMethod()}"
        End Get
    End Property

    Private Shared _emailUploadWorker As OnboardingEmailWorker
    ''' <summary>
    ''' The worker is created on the first read and then reused, so Run, syncEmails,
    ''' runEntryIDSearch and getLastSyncData all share one UploadQueue.
    ''' </summary>
    Public Shared ReadOnly Property OnboardingEmailUploadWorker As OnboardingEmailWorker
        Get
            If _emailUploadWorker Is Nothing Then
                _emailUploadWorker = New OnboardingEmailWorker(False)
            End If
            Return _emailUploadWorker
        End Get
    End Property
    ''' <summary>
    ''' Set to True only when a pass finds no IDs and moreToSyncFlag is False, meaning no later
    ''' window remains.
    ''' </summary>
    Public Shared FullSyncCompleted As Boolean

    ''' <summary>
    ''' Public lock object; in this class only SetSyncingFlags takes it.
    ''' </summary>
    Public Shared EmailSyncingLock As New Object()
    Public Shared Sub SetSyncingFlags()
        SyncLock EmailSyncingLock
            EmailSyncDaemon.FullSync = True
        End SyncLock
    End Sub


    ''' <summary>
    ''' The parameter must be a boxed CancellationToken; a failed cast, or any exception inside the
    ''' loop, is caught below and ends the thread, because the Try wraps the whole While.
    ''' </summary>
    Public Shared Sub Run(ByVal parameter As Object)
        ' A default token is never cancelled; it is replaced by the cast on the next line.
        Dim cancellationToken As CancellationToken = New CancellationToken()
        Try
            cancellationToken = CType(parameter, CancellationToken)
            Dim connectionAttempts As Integer = 1

            ' Always process (cached or new) onboarding emails in the background
            While cancellationToken.IsCancellationRequested = False

                ' Don't start a sync until we have a connection, 
                ' every 30 seconds print a clear log entry that still no internet connectivity
                connectionAttempts = 1
                ' Each iteration waits up to 30 seconds on ConnectionManualEvent. The counter
                ' reaches 11 on the 11th wait, which triggers a full connectivity check and resets
                ' it to 1. After that the check runs on every 10th wait, about every five minutes
                ' when the wait times out.
                While InternetConnectionWatcher.IsInternetAvailable <> True Or InternetConnectionWatcher.IsInternetAvailable Is Nothing
                    createLogEntry(LogEntryType.Info, "EmailSyncDaemon not started, InternetConnectionWatcher.IsInternetAvailable", InternetConnectionWatcher.IsInternetAvailable)
                    AddinModule.CurrentInstance.ConnectionManualEvent.WaitOne(TimeSpan.FromSeconds(30), True)

                    'Non blocking checking of the internet connection not needed here, as we are in a thread rather than at startup
                    If connectionAttempts > 10 Then
                        Call InternetConnectionWatcher.Instance.CheckForInternetConnection(InternetConnectionCheckOptions.Everything)
                        connectionAttempts = 1
                    End If
                    connectionAttempts +=1
                End While
                
                ' Wait until the sync event is triggered
                AddinModule.CurrentInstance.EmailSyncAutoResetEvent.WaitOne()

                'Under normal operation, UploadQueue will be empty until just before one calculates more to sync to be checked in SyncEmails()
                ' Therefore, the following will prevent syncing if there are email (that may not have been processed before last closing down)
                If EmailSyncDaemon.OnboardingEmailUploadWorker.UploadQueue.Count > 0 Then
                    ' If queued onboarding items are left over, this iteration does not sync. It
                    ' sets moreToSyncFlag so that a later pass continues paging, and asks the
                    ' add-in to process the queue. The loop then returns to the connectivity wait
                    ' and the sync event.
                    createLogEntry(LogEntryType.Important, $"Processing cached emails before startup sync",
                                   $"{{""cached_emails_to_process"": {EmailSyncDaemon.OnboardingEmailUploadWorker.UploadQueue.Count}}}")
                    moreToSyncFlag = True
                    AddinModule.CurrentInstance.SendMessage(AddinModuleMessages.EmailUploadItemQueued)

                Else ' we don't process cached emails, but we will first clear the email cache
                    ' The null check is needed because the send/receive worker may not exist yet;
                    ' when it does and holds items, its cache is discarded before the new sync.
                    If AddinModule.CurrentInstance.SendReceiveEmailUploadWorker IsNot Nothing AndAlso AddinModule.CurrentInstance.SendReceiveEmailUploadWorker.UploadQueue.Count > 0 Then
                        createLogEntry(LogEntryType.Info, $"Clear cached send/received emails before startup sync",
                                       $"{{""emails_cleared"": {AddinModule.CurrentInstance.SendReceiveEmailUploadWorker.UploadQueue.Count}}}")
                        AddinModule.CurrentInstance.SendReceiveEmailUploadWorker.ClearEmailCache()
                    End If
                    ' FullSync is raised under its lock before the pass, so readers see it set
                    ' while syncEmails runs.
                    SetSyncingFlags()
                    syncEmails()
                End If
            End While

        Catch ex As Exception
            ' Only the outer handler logs the exception here; the loop is not restarted, so the
            ' daemon stops until Run is started again.
            My.LogManager.Local.[Error](ex, "EmailSyncDaemon")
        End Try

    End Sub

    ''' <summary>
    ''' Performs one sync pass over the window returned by getLastSyncData; any exception is logged
    ''' and the pass ends, and Run keeps looping.
    ''' </summary>
    Private Shared Sub syncEmails()
        Try
            createLogEntry(LogEntryType.Info, "thread", Thread.CurrentThread.ManagedThreadId)
            ' Holds pairs of entry ID and date; the date is used only for sorting before items are
            ' queued.
            Dim listOfIDs As New List(Of KeyValuePair(Of String, Date))
            Dim lastSync As String = String.Empty
            Dim lastSyncFilter As String = String.Empty
            Dim sqlFilter As String = String.Empty
            Dim getEntriesWatch As New Stopwatch()

            createLogEntry(LogEntryType.Info, "Settings.UseNewUploadQueuing", Settings.UseNewUploadQueuing)

            Dim rdoSession As Redemption.RDOSession = MAPIManager.RdoSession
            ' The store ID is the part of the root folder ID before the first "--".
            Dim storeID As String = Split(ICS.get_user_root_Store_FolderID(rdoSession), "--")(0)
            ' This must run before GetSyncMethod, because it updates lastEmailSyncTime, which
            ' GetSyncMethod compares with today; passing SyncMethod.MAPI makes the filter use the
            ' yyyy-MM-dd format.
            lastSync = getLastSyncData(SyncMethod.MAPI)
            sync_method_used = GetSyncMethod()

            Dim matchingStore As Redemption.RDOStore = Nothing
            Try
                ' The store is looked up only for its name in the log line. It is released in
                ' Finally even if logging fails, and the ?. skips the release when the lookup left
                ' it Nothing.
                matchingStore = rdoSession.GetStoreFromID(storeID)
                createLogEntry(LogEntryType.Important, "Startup sync started", $"{{""sync_method"": ""{sync_method_used}"", ""last_timestamp"": ""{lastEmailSyncTime}"", ""store_name"": ""{matchingStore.Name}"", ""inbox_sentitems"": ""{Settings.SyncOnlyInboxAndSent}"", ""redirect_folders"": ""{Settings.SyncRedirectFolders}""}}")
            Finally
                matchingStore?.ReleaseComObject()
            End Try

            createLogEntry(LogEntryType.Info, "Settings.UseNewUploadQueuing", Settings.UseNewUploadQueuing)

            ' if resync is forced, clear up the queues queue filters for the onboarding emails are changed
            If _forceResync Then
                ' On a forced resync the onboarding queues are emptied before new IDs are fetched,
                ' so the resync starts from empty queues.
                createLogEntry(LogEntryType.Warning, "Full resynchronization of on-boarding data initiated.")
                OnboardingEmailUploadWorker.ClearQueues()
            End If

            ' A "search" result from GetSyncMethod matches no case here and goes to Case Else,
            ' which leaves listOfIDs empty for this pass.
            Select Case sync_method_used
                Case "mapitable"
                    createLogEntry(LogEntryType.Info, "Start MAPI Table syncing")
                    'first check MSO
                    If Settings.MapiTableMethod = "sql" Then
                        ' if we do not have a time to sync from, then return blank. we do not want to do a whole mailbox sync with sql
                        If String.IsNullOrWhiteSpace(lastSync) Then
                            ' An empty filter would select every entry ID in the mailbox. The
                            ' Return also skips ForceResync(False) below, so a pending forced
                            ' resync stays set for the next pass.
                            createLogEntry(LogEntryType.Error, "SQL Method Sync aborted due to a blank filter. This would retrieve all email ids in the mailbox")
                            Return
                        End If
                        ' The filter from getLastSyncData becomes the WHERE clause; the ordering
                        ' by modification time does not matter in the end, because the list is
                        ' re-sorted by date below.
                        lastSyncFilter = "SELECT EntryID, SentOn, ReceivedTime from FOLDER where " & lastSync & " order by LastModificationTime desc"
                        ' With this debugging flag the MAPI search is skipped and the pass behaves
                        ' as if nothing was found.
                        If DebuggingFlags.SYNC_NO_MAPI_RUN Then
                            listOfIDs = New List(Of KeyValuePair(Of String, Date))
                        Else
	                        ' Only the search itself is timed, so the logged average excludes
	                        ' queuing work.
	                        getEntriesWatch.Start()
                            listOfIDs = runEntryIDSearch("sql", lastSyncFilter)
							getEntriesWatch.Stop()

                            LogGetEntryIDsElapsedTime(getEntriesWatch, listOfIDs.Count(), $"MAPI {"sql"}")
                        End If
                    Else
	                    getEntriesWatch.Start()
                        ' The restriction path passes lastSync through even when it is blank,
                        ' unlike the SQL path.
                        listOfIDs = runEntryIDSearch("restriction", lastSync)
	                    getEntriesWatch.Stop()

                        LogGetEntryIDsElapsedTime(getEntriesWatch, listOfIDs.Count(), $"MAPI {"restriction"}")
                    End If

                Case "ics"
                    createLogEntry(LogEntryType.Info, "Start ICS syncing")
                    getEntriesWatch.Start()
                    ' ICS results are not returned; they are placed in the shared
                    ' ICS_EntryIDQueue, which is counted before draining so the logged count
                    ' matches what was found.
                    ICSSyncing.GetNewEntryIDs(_forceResync, Settings.SyncOnlyInboxAndSent)
	                getEntriesWatch.Stop()

                    LogGetEntryIDsElapsedTime(getEntriesWatch, ICSSyncing.ICS_EntryIDQueue.Count, "ICS")

                    ' An entry is added only when TryDequeue succeeds, and the loop stops once the
                    ' queue reports empty.
                    While Not ICSSyncing.ICS_EntryIDQueue.IsEmpty
                        Dim newEntry As New KeyValuePair(Of String, Date)
                        If ICSSyncing.ICS_EntryIDQueue.TryDequeue(newEntry) Then listOfIDs.Add(newEntry)
                    End While
                    createLogEntry(LogEntryType.Info, "End ICS syncing")
                    ' An ICS pass always clears moreToSyncFlag, so an empty ICS result marks the
                    ' sync complete instead of requesting another window.
                    moreToSyncFlag = False
                Case Else
                    createLogEntry(LogEntryType.Info, "no recognized account type")

            End Select

            ' This runs after every method branch, including Case Else, so a forced resync is
            ' applied to one pass only.
            ForceResync(False)

            ' The sort is ascending by date, so older mail is queued first; an item dated the 1st
            ' goes ahead of one dated the 3rd.
            listOfIDs.Sort(Function(kv1, kv2) kv1.Value.CompareTo(kv2.Value))

            createLogEntry(LogEntryType.Info, "listOfIDs.Count", listOfIDs.Count)

            If listOfIDs.Count > 0 Then
                AppMetrics.Instance.Measure.Counter.Increment(SyncMailCounter, listOfIDs.Count)
                For Each listEntry In listOfIDs
                    ' IDs are enqueued without removing duplicates, so an item found in more than
                    ' one folder search is queued more than once.
                    OnboardingEmailUploadWorker.UploadQueue.Enqueue(New EmailUploadMessageContext(listEntry.Key, False))
                Next

                ' Clearing any signal raised during this pass makes Run block at WaitOne until the
                ' event is set again, instead of starting another pass at once.
                AddinModule.CurrentInstance.EmailSyncAutoResetEvent.Reset()
                AddinModule.CurrentInstance.SendMessage(AddinModuleMessages.EmailUploadItemQueued)

            Else
                createLogEntry(LogEntryType.Info, "No emails found")

                ' With nothing found, a set moreToSyncFlag means later windows remain, so
                ' EmailSyncStart is sent to continue; otherwise the sync is marked complete and
                ' the send/receive worker may update timestamps again.
                If moreToSyncFlag = True Then
                    AddinModule.CurrentInstance.SendMessage(AddinModuleMessages.EmailSyncStart)
                Else
                    FullSyncCompleted = True
                    AddinModule.CurrentInstance.SendReceiveEmailUploadWorker.IgnoreUpdatingTimestamp = False
                End If
            End If

        Catch ex As Exception
            ' The error is logged and the pass ends; Run goes back to waiting for the next sync
            ' event.
            createLogEntry(LogEntryType.Error, "general error", "", ex)
        End Try

    End Sub

    ''' <summary>
    ''' The average is the total milliseconds divided by the count: 12000 ms for 300 IDs gives 40 ms
    ''' per ID and is logged as Error because it exceeds 10000 ms, while 5000 ms is logged as
    ''' Important. With zero IDs the Double division gives Infinity, or NaN at 0 ms, rather than
    ''' throwing.
    ''' </summary>
    Private Shared Sub LogGetEntryIDsElapsedTime(watch As Stopwatch, entryIdCount As Integer, syncMethod As String)
        Dim timePerEntry As Double = CType(watch.ElapsedMilliseconds(), Double) / entryIdCount
        If watch.ElapsedMilliseconds() > 10000 Then
	        createLogEntry(LogEntryType.Error, $"Time elapsed to scan folders using {syncMethod}", $"{{""total_search_time"": {watch.ElapsedMilliseconds()}, ""average_search_time_per_entry_id"": {timePerEntry}, ""entry_ids_found"": {entryIdCount}}}")
        Else
	        createLogEntry(LogEntryType.Important, $"Time elapsed to scan folders using {syncMethod}", $"{{""total_search_time"": {watch.ElapsedMilliseconds()}, ""average_search_time_per_entry_id"": {timePerEntry}, ""entry_ids_found"": {entryIdCount}}}")
        End If
    End Sub

    ''' <summary>
    ''' Returns "mapitable" or "search" when the offline window covers the gap since
    ''' lastEmailSyncTime, and "ics" otherwise. For example, with 30 days offline, 0 months and
    ''' cached mode off, a last sync 10 days ago gives mapitable (10 &lt; 30), but one 45 days ago
    ''' falls through both checks to "ics".
    ''' </summary>
    Public Shared Function GetSyncMethod() As String
        Dim syncMethod As String = String.Empty

        ' A window of 365 days or more, 12 months or more, both values zero, or full cached mode
        ' counts as covering any gap, so the date is not checked.
        If account_DaysToKeepOffline >= 365 Or account_MonthsToKeepOffline >= 12 Or (account_DaysToKeepOffline = 0 And account_MonthsToKeepOffline = 0) Or account_FullCachedMode Then
            ' Only "auto_search" yields "search"; "auto", "auto_mapitable" and any unrecognized
            ' value all yield "mapitable".
            Select Case Settings.AddinSyncMethod
                Case "auto"
                    syncMethod = "mapitable"
                Case "auto_search"
                    syncMethod = "search"
                Case "auto_mapitable"
                    syncMethod = "mapitable"
                Case Else
                    syncMethod = "mapitable"
            End Select

            ' Assigning to the function name sets the return value, and Exit Function returns it
            ' at once.
            GetSyncMethod = syncMethod
            Exit Function
        End If

        If account_DaysToKeepOffline > 0 Then
            If Date.UtcNow.Subtract(lastEmailSyncTime).Days < account_DaysToKeepOffline Then
                Select Case Settings.AddinSyncMethod
                    Case "auto"
                        syncMethod = "mapitable"
                    Case "auto_search"
                        syncMethod = "search"
                    Case "auto_mapitable"
                        syncMethod = "mapitable"
                    Case Else
                        syncMethod = "mapitable"
                End Select

                GetSyncMethod = syncMethod
                Exit Function
            End If
        End If

        If account_MonthsToKeepOffline > 0 Then
            ' A month is counted as 30 days, so 3 months covers a gap of up to 89 whole days.
            If Date.UtcNow.Subtract(lastEmailSyncTime).Days < account_MonthsToKeepOffline * 30 Then
                Select Case Settings.AddinSyncMethod
                    Case "auto"
                        syncMethod = "mapitable"
                    Case "auto_search"
                        syncMethod = "search"
                    Case "auto_mapitable"
                        syncMethod = "mapitable"
                    Case Else
                        syncMethod = "mapitable"
                End Select

                GetSyncMethod = syncMethod
                Exit Function
            End If

        End If

        ' Reached only when a day or month window is set but the gap since the last sync is at
        ' least that long.
        Return "ics"

    End Function

    ''' <summary>
    ''' searchKind ("sql" or "restriction") and the criteria are passed unchanged to MAPIManager,
    ''' with a start date one year before OnboardingStartDate; with SyncOnlyInboxAndSent set, the
    ''' separate folder results are concatenated.
    ''' </summary>
    Private Shared Function runEntryIDSearch(ByVal searchKind As String, ByVal searchCriteria As String) As List(Of KeyValuePair(Of String, Date))
        Dim listOfIDs As New List(Of KeyValuePair(Of String, Date))
        createLogEntry(LogEntryType.Info, "before MAPI Table Search")
        createLogEntry(LogEntryType.Info, "Emails in onboarding upload queue", OnboardingEmailUploadWorker.UploadQueue.Count)

        If Not Settings.SyncOnlyInboxAndSent Then
            listOfIDs = MAPIManager.Run(AddinModule.PrimaryStoreID, ignore_folders, Settings.BlackLists.folders, Settings.OnboardingStartDate.AddYears(-1), searchKind, searchCriteria, True, Settings.SyncCount, connection_type)
        Else
            Dim listOfIDsFromInbox = MAPIManager.RunInboxSync(AddinModule.PrimaryStoreID, ignore_folders, Settings.BlackLists.folders, Settings.OnboardingStartDate.AddYears(-1), searchKind, searchCriteria, True, Settings.SyncCount, connection_type)
            listOfIDs.AddRange(listOfIDsFromInbox)

            Dim listOfIDsFromSentFolder = MAPIManager.RunSentItemsSync(AddinModule.PrimaryStoreID, ignore_folders, Settings.BlackLists.folders, Settings.OnboardingStartDate.AddYears(-1), searchKind, searchCriteria, True, Settings.SyncCount, connection_type)
            listOfIDs.AddRange(listOfIDsFromSentFolder)
            If Settings.SyncRedirectFolders Then
                ' redirect_folders is filled under redirect_folder_lock, and only its first entry
                ' is passed to the redirect-folder search.
                SyncLock redirect_folder_lock
                    Call get_redirect_folders(AddinModule.PrimaryStoreID)
                End SyncLock

                Dim listOfIDsFromRedirectFolders = MAPIManager.RunRedirectFoldersSync(AddinModule.PrimaryStoreID, ignore_folders, Settings.BlackLists.folders, redirect_folders.Item(0), Settings.OnboardingStartDate.AddYears(-1), searchKind, searchCriteria, True, Settings.SyncCount, connection_type)
                listOfIDs.AddRange(listOfIDsFromRedirectFolders)
            End If
        End If
        createLogEntry(LogEntryType.Info, "after MAPIManager.Run")

        Return listOfIDs
    End Function

    ''' <summary>
    ''' Asks the server for the last sync point and updates the shared lastEmailSyncTime,
    ''' moreToSyncFlag, last_search_time and lastEmailSyncID. It returns a filter for the window
    ''' after lastEmailSyncTime up to dayPagSize days later. Any failure returns an empty string,
    ''' and most failure paths set getLastSyncTracker to True.
    ''' </summary>
    Friend Shared Function getLastSyncData(Optional ByVal syncMethod As SyncMethod = SyncMethod.UNKNOWN) As String
        Dim lastSync As String = String.Empty
        Dim lastSyncFilter As String = String.Empty
        Dim lastSyncTracker As Date = Nothing
        Try
            createLogEntry(LogEntryType.Info, "thread", Thread.CurrentThread.ManagedThreadId)
            ' Without a user name the server is not called, and the empty filter is returned.
            If UserName <> String.Empty Then
                createLogEntry(LogEntryType.Info, "moreToSyncFlag", moreToSyncFlag)
                Try
                    createLogEntry(LogEntryType.Info, "starting last sync")
                    createLogEntry(LogEntryType.Info, "getLastSyncTracker", getLastSyncTracker)
                    lastSync = ZenmeTroAPI_global.getLastSync(versionID, UserName, CR_Token, lastSyncOutput, getLastSyncTracker, computer_name, "get_last_sync", justOpened)
                    ' justOpened is cleared after the first call that returns without an
                    ' exception, so it is sent as True only on that call.
                    If justOpened Then
                        'The first time we try the node server after opening Outlook we may get a timeout while the server loads.
                        justOpened = False
                    End If
                Catch webEx As System.Net.WebException
                    ' Network and other errors leave lastSync empty, which leads to the "Error
                    ' getting last sync data" branch below.
                    lastSync = String.Empty
                    createLogEntry(LogEntryType.Error, "Web Error trying get lastsync", "", webEx)
                Catch ex2 As Exception
                    lastSync = String.Empty
                    createLogEntry(LogEntryType.Error, "Error trying get lastsync", "", ex2)
                End Try

                If lastSync <> String.Empty Then
                    Try
                        createLogEntry(LogEntryType.Info, "starting deserializing")
                        lastSyncOutput = JsonConvert.DeserializeObject(Of ZenmeTroAPI.af.API_LastSyncDateOutput)(lastSync)
                    Catch ex1 As Exception
                        ' A deserialization failure marks the existing output with synccode -1, so
                        ' the check below takes the incorrect-credentials path.
                        lastSyncOutput.synccode = -1
                        createLogEntry(LogEntryType.Error, "Error converting last sync output", "", ex1)
                    End Try

                    Try
                        ' Only synccode 0 is treated as success; any other code is reported as
                        ' incorrect credentials.
                        If lastSyncOutput.synccode = 0 Then
                            createLogEntry(LogEntryType.Info, "sync code 0")
                            getLastSyncTracker = False
                            update_progress(ZenmeTroAPI_global, Settings.AddinSyncMethod, -1, -1, -1, -1, Nothing, Nothing)

                            ' A server-requested resync empties the onboarding queues here and
                            ' notifies the add-in through a ForceResync message.
                            If lastSyncOutput.force_resync Then
                                ' in the event we are asked to do a full resync, we clear the upload queues for all (offline and send/received emails.
                                OnboardingEmailUploadWorker.ClearQueues()
                                AddinModule.CurrentInstance.SendMessage(AddinModuleMessages.ForceResync)
                            End If

                            ' This branch continues a paged sync and ignores the server timestamp.
                            ' The check against 200 years ago skips an unset Date, since Date's
                            ' default value is in year 1. With dayPagSize 7 and a start on the
                            ' 1st, the window moves to the 8th through the 15th.
                            If moreToSyncFlag AndAlso lastEmailSyncTime > Now.AddYears(-200) Then
                                Try
                                    lastEmailSyncTime = lastEmailSyncTime.AddDays(dayPagSize)
                                    lastSyncTracker = lastEmailSyncTime.AddDays(dayPagSize)
                                    last_search_time = lastSyncTracker

                                    If lastSyncTracker < Date.UtcNow Then
                                        moreToSyncFlag = True
                                    Else
                                        moreToSyncFlag = False
                                    End If
                                    lastSyncFilter = SetSyncFilter(syncMethod, lastEmailSyncTime, lastSyncTracker)
                                    Exit Try
                                Catch ex1 As Exception
                                    lastSyncFilter = String.Empty
                                End Try
                            Else
                                ' On a fresh start the server timestamp is limited to at most one
                                ' year back, and a missing timestamp also starts one year back.
                                If Not IsNothing(lastSyncOutput.timestamp) Then
                                    If lastSyncOutput.timestamp < Now.AddYears(-1) Then
                                        lastEmailSyncTime = Now.AddYears(-1)
                                    Else
                                        lastEmailSyncTime = lastSyncOutput.timestamp
                                    End If
                                Else
                                    lastEmailSyncTime = Now.AddYears(-1)
                                End If


                                ' If the window end is still before now, later windows remain, and
                                ' moreToSyncFlag tells syncEmails to request another pass when
                                ' this one finds nothing.
                                lastSyncTracker = lastEmailSyncTime.AddDays(dayPagSize)
                                last_search_time = lastSyncTracker

                                If lastSyncTracker < Date.UtcNow Then
                                    moreToSyncFlag = True
                                    createLogEntry(LogEntryType.Info, "more to sync")
                                Else
                                    moreToSyncFlag = False
                                    createLogEntry(LogEntryType.Info, "no more to sync")
                                End If

                                If Not String.IsNullOrWhiteSpace(lastSyncOutput.message_id) Then
                                    lastEmailSyncID = lastSyncOutput.message_id
                                Else
                                    lastEmailSyncID = String.Empty
                                End If
                                Try
                                    ' A failure here leaves an empty filter, which makes the SQL
                                    ' path in syncEmails abort.
                                    lastSyncFilter = SetSyncFilter(syncMethod, lastEmailSyncTime, lastSyncTracker)
                                    Exit Try
                                Catch ex1 As Exception
                                    lastSyncFilter = String.Empty
                                End Try
                            End If
                            createLogEntry(LogEntryType.Info, "lastEmailSyncTime", lastEmailSyncTime)
                            Exit Try
                        Else
                            createLogEntry(LogEntryType.Warning, "Incorrect credentials for getting last sync data")
                            ' Failures set getLastSyncTracker, which is sent as an argument on the
                            ' next getLastSync call.
                            getLastSyncTracker = True
                            Exit Try
                        End If
                    Catch ex2 As Exception
                        createLogEntry(LogEntryType.Error, "Error converting last sync output", "", ex2)
                        getLastSyncTracker = True
                        Exit Try
                    End Try
                Else
                    createLogEntry(LogEntryType.Warning, "Error getting last sync data")
                    getLastSyncTracker = True
                End If
                createLogEntry(LogEntryType.Info, "lastSync", lastSyncFilter)
            Else
                createLogEntry(LogEntryType.Warning, "Unable to get username")
                getLastSyncTracker = True
            End If

            Return lastSyncFilter


        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "Error when construction SQL filter for MAPI Sync", "", ex)
            Return String.Empty
        Finally
            ' The return value is already captured before Finally runs, so clearing these locals
            ' does not change what the caller receives.
            lastSync = Nothing
            lastSyncFilter = Nothing
            lastSyncTracker = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a restriction that matches items where either of the first two tagged properties is
    ''' after the start and at or before the cutoff, and the third property starts with IPM.Note.
    ''' SyncMethod values other than MAPI and UNKNOWN return an empty string.
    ''' </summary>
    Private Shared Function SetSyncFilter(syncMethod As SyncMethod, lastEmailSyncTime As Date, cutoffTime As Date) As String
        Dim lastSyncFilter As String = String.Empty
        Dim lastSync1 As String = String.Empty
        Dim cutoffTimeString As String = String.Empty
        Select Case syncMethod
            Case SyncMethod.MAPI
                ' The 5th of March at 09:05:03 becomes month 03, day 05 and 09:05:03 in 24-hour
                ' form, with no culture-specific text.
                lastSync1 = lastEmailSyncTime.ToString("yyyy-MM-dd HH:mm:ss")
                cutoffTimeString = cutoffTime.ToString("yyyy-MM-dd HH:mm:ss")
                lastSyncFilter = "(((""http://schemas.microsoft.com/mapi/proptag/0x0E060040"" > '" & lastSync1 & "' AND ""http://schemas.microsoft.com/mapi/proptag/0x0E060040"" <= '" & cutoffTimeString & "') OR (""http://schemas.microsoft.com/mapi/proptag/0x00390040"" > '" & lastSync1 & "' AND ""http://schemas.microsoft.com/mapi/proptag/0x00390040"" <= '" & cutoffTimeString & "')) AND (""http://schemas.microsoft.com/mapi/proptag/0x001a001e"" Like 'IPM.Note%'))"
            Case SyncMethod.UNKNOWN
                ' Choose picks the abbreviation by the 1-based month, so March gives "5 Mar"
                ' followed by the year and a long time that FormatDateTime formats with the
                ' current culture.
                lastSync1 = DateAndTime.Day(lastEmailSyncTime) & " " & Choose(Month(lastEmailSyncTime), "Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec") & " " & Year(lastEmailSyncTime) & " " & FormatDateTime(lastEmailSyncTime, DateFormat.LongTime)
                cutoffTimeString = DateAndTime.Day(cutoffTime) & " " & Choose(Month(cutoffTime), "Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec") & " " & Year(cutoffTime) & " " & FormatDateTime(cutoffTime, DateFormat.LongTime)
                lastSyncFilter = "(((""http://schemas.microsoft.com/mapi/proptag/0x0E060040"" > '" & lastSync1 & "' AND ""http://schemas.microsoft.com/mapi/proptag/0x0E060040"" <= '" & cutoffTimeString & "') OR (""http://schemas.microsoft.com/mapi/proptag/0x00390040"" > '" & lastSync1 & "' AND ""http://schemas.microsoft.com/mapi/proptag/0x00390040"" <= '" & cutoffTimeString & "')) AND (""http://schemas.microsoft.com/mapi/proptag/0x001a001e"" Like 'IPM.Note%'))"
        End Select
        Return lastSyncFilter
    End Function

 End Class
