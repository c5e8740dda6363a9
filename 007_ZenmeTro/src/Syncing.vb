Imports System.Net
Imports Newtonsoft.Json
Imports System.Threading
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.DirectoryServices.AccountManagement
Imports Redemption
Imports System.Runtime.InteropServices
Imports Ionic.Zip
Imports Zenbetra.Common.Extensions
Imports Zenbetra.MAPI
Imports Zenbetra.Outlook.Objects
Imports PdfSharp.Pdf.IO
Imports Zenbetra.Common.Logging
Imports Zenbetra.Common.Windows.Logging
Imports System.Globalization
Imports NLog
Imports ZenmeTro.Redemption
Imports Zenbetra.API.Model.Core.V1.UpdateEmail
Imports Zenbetra.Common
Imports Zenbetra.Outlook.DB
Imports System.Threading.Tasks
Imports Zenbetra.API.Model.ApiExternal.SyncProgress


Module Syncing

    Public lastEmailSyncTime As Date

    Public lastEmailSyncID As String = String.Empty
    Public syncFolderPathStr As String = String.Empty
    Public lastSyncOutput As New ZenmeTroAPI.af.API_LastSyncDateOutput
    ''' <summary>
    ''' Folder names are listed in lower case except the last two, which keep their capitals.
    ''' </summary>
    Public ignore_folders As New List(Of String)({"drafts", "sync issues", "rss feeds", "outbox", "search folders", "news feed", "quick step settings", "conversation action settings", "working set", "tasks", "conflicts", "Zenbetra Scanning", "Zenbetra Compliance Alerts"})
    Public msFileTypes As New List(Of String)({".docx", ".pptx", ".xlsx"})

    Private rgx As New Regex("^[a-zA-Z\d]+[\w\-\u2010\.'\+]*@[a-zA-Z\d\-]+(\.[a-zA-Z\d\-]+)*\.[a-zA-Z]+$", RegexOptions.IgnoreCase)
    Public cached_entryIDs As New Dictionary(Of String, Date)

    Public sync_method_used As String = String.Empty
    Public redirect_folder_lock As New Object
    Public redirect_folders As New Dictionary(Of String, HashSet(Of String))
    Public last_search_time As Date
    Public Sub sync_emails_start(Optional ByVal send_receive As Boolean = False)
        createLogEntry(LogEntryType.Debug, "thread", Thread.CurrentThread.ManagedThreadId)
        ' syncInProcess is set before the account type is read. It is cleared here only on the
        ' early ICS return and on an exception. The paths that start a worker or task leave it
        ' True.
        syncInProcess = True

        Try
            sync_method_used = String.Empty
            createLogEntry(LogEntryType.Debug, "Settings.addin_sync_method", Settings.AddinSyncMethod)
            ICSSyncing.reset_cache_data()

            Select Case accountType
                Case 1 ' imap account
                    If String.IsNullOrEmpty(Settings.AddinSyncMethod) Then
                        ' The IsBusy guards are needed because RunWorkerAsync throws if that
                        ' BackgroundWorker is already running. A sync request that arrives while a
                        ' worker runs is dropped.
                        If Not BackgroundWorkers.CheckEmailUpdateBackgroundWorker.IsBusy Then BackgroundWorkers.CheckEmailUpdateBackgroundWorker.RunWorkerAsync()
                    ElseIf Settings.AddinSyncMethod = "mapitable" Then
                        If Not BackgroundWorkers.MAPICheckEmailUpdateBackgroundWorker.IsBusy Then BackgroundWorkers.MAPICheckEmailUpdateBackgroundWorker.RunWorkerAsync()
                    Else
                        If Not BackgroundWorkers.CheckEmailUpdateBackgroundWorker.IsBusy Then BackgroundWorkers.CheckEmailUpdateBackgroundWorker.RunWorkerAsync()
                    End If
                Case 3 'exchange account
                    If String.IsNullOrEmpty(Settings.AddinSyncMethod) OrElse Settings.AddinSyncMethod = "auto" Then
                        auto_sync_emails_start(send_receive)
                    ElseIf Settings.AddinSyncMethod = "ics" Then
                        If startup_sync_done AndAlso Not send_receive AndAlso Settings.IcsPeriodic = "off" Then
                            'If not a startup sync and if send_receive: not periodic 
                            createLogEntry(LogEntryType.Runtime, "ics_periodic=off")
                            syncInProcess = False
                            Return
                        End If
                        sync_method_used = "ics"
                        ' ICS sync runs on a thread-pool Task rather than a BackgroundWorker, so
                        ' no IsBusy guard applies and two ICS syncs can overlap.
                        Dim newTask As New Task(Sub()
                                                    ICS.sync_emails_ICS(send_receive)
                                                End Sub)
                        newTask.Start()
                    ElseIf Settings.AddinSyncMethod = "search" Then
                        sync_method_used = "search"
                        If Not BackgroundWorkers.CheckEmailUpdateBackgroundWorker.IsBusy Then BackgroundWorkers.CheckEmailUpdateBackgroundWorker.RunWorkerAsync()
                    ElseIf Settings.AddinSyncMethod = "mapitable" Then
                        sync_method_used = "mapitable"
                        If Not BackgroundWorkers.MAPICheckEmailUpdateBackgroundWorker.IsBusy Then BackgroundWorkers.MAPICheckEmailUpdateBackgroundWorker.RunWorkerAsync()
                    Else
                        auto_sync_emails_start(send_receive)
                    End If
                Case 0

                Case Else
                    createLogEntry(LogEntryType.Debug, "not recognised account type")
            End Select


        Catch ex As Exception
            createLogEntry(LogEntryType.ErrorNotify, "general error", , ex)
            syncInProcess = False
        End Try

    End Sub

    Private Sub auto_sync_emails_start(Optional ByVal send_receive As Boolean = False)
        ' A window of 365 days or more, 12 months or more, both values 0, or full cached mode all
        ' use the MAPI table or search workers. Only the three auto values start anything; any
        ' other setting value starts nothing here.
        If account_DaysToKeepOffline >= 365 Or account_MonthsToKeepOffline >= 12 Or (account_DaysToKeepOffline = 0 And account_MonthsToKeepOffline = 0) Or account_FullCachedMode Then
            'online or outlook 2010 / 2007 cached sync with mapi table
            Select Case Settings.AddinSyncMethod
                Case "auto"
                    sync_method_used = "mapitable"
                    If Not BackgroundWorkers.MAPICheckEmailUpdateBackgroundWorker.IsBusy Then BackgroundWorkers.MAPICheckEmailUpdateBackgroundWorker.RunWorkerAsync()
                Case "auto_search"
                    sync_method_used = "search"
                    If Not BackgroundWorkers.CheckEmailUpdateBackgroundWorker.IsBusy Then BackgroundWorkers.CheckEmailUpdateBackgroundWorker.RunWorkerAsync()
                Case "auto_mapitable"
                    sync_method_used = "mapitable"
                    If Not BackgroundWorkers.MAPICheckEmailUpdateBackgroundWorker.IsBusy Then BackgroundWorkers.MAPICheckEmailUpdateBackgroundWorker.RunWorkerAsync()
            End Select

        ElseIf startup_sync_done AndAlso (account_DaysToKeepOffline > 0 Or account_MonthsToKeepOffline > 0) Then
            'outlook 2010 / 2007 limited cached sync
            'check if outlook call returned value and stored in settings, if not stored then search, otherwise
            'check how random outlook is behaving

            Select Case Settings.AddinSyncMethod
                Case "auto"
                    sync_method_used = "mapitable"
                    If Not BackgroundWorkers.MAPICheckEmailUpdateBackgroundWorker.IsBusy Then BackgroundWorkers.MAPICheckEmailUpdateBackgroundWorker.RunWorkerAsync()
                Case "auto_search"
                    sync_method_used = "search"
                    If Not BackgroundWorkers.CheckEmailUpdateBackgroundWorker.IsBusy Then BackgroundWorkers.CheckEmailUpdateBackgroundWorker.RunWorkerAsync()
                Case "auto_mapitable"
                    sync_method_used = "mapitable"
                    If Not BackgroundWorkers.MAPICheckEmailUpdateBackgroundWorker.IsBusy Then BackgroundWorkers.MAPICheckEmailUpdateBackgroundWorker.RunWorkerAsync()
            End Select

        Else

            ' Once the startup sync is done and periodic ICS is off, only a send/receive triggers
            ' an ICS sync.
            If startup_sync_done AndAlso Not send_receive AndAlso Settings.IcsPeriodic = "off" Then
                'If not a startup sync and if send_receive: not periodic 
                createLogEntry(LogEntryType.Runtime, "ics_periodic=off", "")
                syncInProcess = False
                Return
            End If

            'outlook 2013 cached sync
            sync_method_used = "ics"
            Dim newTask As New Task(Sub()
                                        ICS.sync_emails_ICS(send_receive)
                                    End Sub)
            newTask.Start()

        End If

    End Sub

    Sub get_user_account_details()

        Dim rSession As RDOSession = Nothing
        Dim rAccounts As RDOAccounts = Nothing
        Dim rOrderedAccounts As RDOAccountOrderList = Nothing
        Dim rAccount As RDOAccount = Nothing
        Dim rAccountEntryID As String = String.Empty
        Dim rRootFolder As RDOFolder2 = Nothing
        Dim rRootEntryID As String = String.Empty
        Dim RDOExchange As RDOExchangeAccount = Nothing
        Dim rRules As IRDORules = Nothing
        Dim MDBExchangeStore As RDOExchangeMailboxStore = Nothing
        Dim defaultRecipient As RDOAddressEntry = Nothing

        Try
            rSession = MAPIManager.RdoSession

            Try
                defaultRecipient = rSession.CurrentUser()
                exchange_user_name = defaultRecipient.Address
                exchange_profile_name = rSession.ProfileName
                exchange_server_name = rSession.ExchangeMailboxServerName
                connection_type = rSession.ExchangeConnectionMode
                createLogEntry(LogEntryType.Runtime, "Account connection type", rSession.ExchangeConnectionMode)
            Catch ex As Exception
                createLogEntry(LogEntryType.ErrorNotify, "error updating connection details", , ex)
            Finally
                If defaultRecipient IsNot Nothing Then
                    Marshal.ReleaseComObject(defaultRecipient)
                    defaultRecipient = Nothing
                End If
            End Try

            rAccounts = rSession.Accounts
            rOrderedAccounts = rAccounts.GetOrder(rdoAccountCategory.acMail)

            If rOrderedAccounts IsNot Nothing And rOrderedAccounts.Count > 0 Then

                createLogEntry(LogEntryType.Runtime, "Number of accounts", rOrderedAccounts.Count)

                Try

                    ' Redemption collections are 1-based, so this is the first mail account in the
                    ' profile's account order. Only that account is inspected.
                    rAccount = rOrderedAccounts(1)

                    accountType = rAccount.AccountType

                    If rAccount.AccountType = rdoAccountType.atExchange Then

                        RDOExchange = CType(rAccount, RDOExchangeAccount)
                        MDBExchangeStore = RDOExchange.PrimaryStore

                        createLogEntry(LogEntryType.Debug, "Set exchange store", MDBExchangeStore.Name)

                    Else
                        createLogEntry(LogEntryType.Debug, "Account not Exchange", rAccount.AccountType)
                    End If

                Catch ex As Exception
                    createLogEntry(LogEntryType.ErrorNotify, "error getting exchange account folder", , ex)
                Finally
                    If rAccount IsNot Nothing Then
                        Marshal.ReleaseComObject(rAccount)
                        rAccount = Nothing
                    End If
                End Try

                Try
                    ' Online and drizzle-cached connections leave the keep-offline values and
                    ' account_FullCachedMode unchanged. auto_sync_emails_start relies on those
                    ' values to choose a sync method.
                    If Not (rSession.ExchangeConnectionMode = rdoExchangeConnectionMode.olCachedConnectedDrizzle _
                       Or rSession.ExchangeConnectionMode = rdoExchangeConnectionMode.olOnline) Then

                        createLogEntry(LogEntryType.Runtime, "Account is cached", rOrderedAccounts.Count)

                        ' The major version is the text before the first dot, so "16.0.x" gives
                        ' 16. From version 15 the keep-offline window is read from the store;
                        ' earlier versions only record whether the mode is full cached.
                        If Convert.ToInt16(Split(outlook_version, ".")(0)) >= 15 Then
                            account_DaysToKeepOffline = MDBExchangeStore.DaysToKeepOffline
                            account_MonthsToKeepOffline = MDBExchangeStore.MonthsToKeepOffline
                            createLogEntry(LogEntryType.Debug, "account_DaysToKeepOffline", account_DaysToKeepOffline)
                            createLogEntry(LogEntryType.Debug, "account_MonthsToKeepOffline", account_MonthsToKeepOffline)
                        Else
                            If rSession.ExchangeConnectionMode = rdoExchangeConnectionMode.olCachedConnectedFull Then
                                account_FullCachedMode = True
                            End If
                            createLogEntry(LogEntryType.Debug, "Outlook 2010 (or earlier) in full cached mode", account_FullCachedMode)
                        End If
                    End If

                Catch ex As Exception
                    createLogEntry(LogEntryType.ErrorNotify, "Error getting connection type", , ex)
                End Try


                Dim accountEntryId As String = String.Empty

                Try
                    ' MDBExchangeStore is set only for an Exchange first account. For other
                    ' accounts, reading it throws here and accountEntryId stays empty.
                    accountEntryId = MDBExchangeStore.EntryID  'cast from object
                    Dim addin As AddinModule = AddinModule.CurrentInstance
                    If addin IsNot Nothing Then
                        addin.primaryAccountStoreEntryID = accountEntryId
                        If Settings.HasInboundCheck AndAlso Not DebuggingFlags.NO_DEFENDER_CHECK Then
                            addin.SendMessage(AddinModuleMessages.UpdateDefenderState) 'tell the global addin to get this done
                        End If
                    End If
                Catch ex As Exception
                    createLogEntry(LogEntryType.ErrorNotify, "error getting user_exchangeStore entryID", , ex)
                End Try

                createLogEntry(LogEntryType.Debug, "Settings.sync_redirect_folders", Settings.SyncRedirectFolders)

                If Not DebuggingFlags.NO_REDIRECT_FOLDERS AndAlso Settings.SyncRedirectFolders Then
                    ' get_redirect_folders replaces both sets while it runs, so it is called under
                    ' redirect_folder_lock. Readers of redirect_folders should take the same lock.
                    SyncLock redirect_folder_lock
                        get_redirect_folders(accountEntryId)
                    End SyncLock
                ElseIf DebuggingFlags.NO_REDIRECT_FOLDERS Then
                    createLogEntry(LogEntryType.Debug, "DebuggingFlags.NO_REDIRECT_FOLDERS", DebuggingFlags.NO_REDIRECT_FOLDERS)
                End If

            Else
                createLogEntry(LogEntryType.Debug, "No accounts")
            End If

        Catch ex As Exception
            createLogEntry(LogEntryType.ErrorNotify, "general error", , ex)
        Finally

            If rRules IsNot Nothing Then
                Marshal.ReleaseComObject(rRules)
                rRules = Nothing
            End If
            If MDBExchangeStore IsNot Nothing Then
                Marshal.ReleaseComObject(MDBExchangeStore)
                MDBExchangeStore = Nothing
            End If
            If RDOExchange IsNot Nothing Then
                Marshal.ReleaseComObject(RDOExchange)
                RDOExchange = Nothing
            End If
            If rRootFolder IsNot Nothing Then
                Marshal.ReleaseComObject(rRootFolder)
                rRootFolder = Nothing
            End If
            If rOrderedAccounts IsNot Nothing Then
                Marshal.ReleaseComObject(rOrderedAccounts)
                rOrderedAccounts = Nothing
            End If
            If rAccounts IsNot Nothing Then
                Marshal.ReleaseComObject(rAccounts)
                rAccounts = Nothing
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Returns the primary store entry ID of the first mail account only when it is Exchange.
    ''' Otherwise, or on error, it returns an empty string. Release still runs in the Finally block
    ''' after the Try returns.
    ''' </summary>
    Function GetUserPrimaryAccountID() As String

        Dim rAccounts As RDOAccounts = Nothing
        Dim rOrderedAccounts As RDOAccountOrderList = Nothing
        Dim rAccount As RDOAccount = Nothing
        Dim RDOExchange As RDOExchangeAccount = Nothing
        Dim MDBExchangeStore As RDOExchangeMailboxStore = Nothing

        Try

            rAccounts = MAPIManager.RdoSession.Accounts
            rOrderedAccounts = rAccounts.GetOrder(rdoAccountCategory.acMail)

            If rOrderedAccounts IsNot Nothing And rOrderedAccounts.Count > 0 Then

                createLogEntry(LogEntryType.Runtime, "Number of accounts", rOrderedAccounts.Count)

                Try

                    rAccount = rOrderedAccounts(1)

                    accountType = rAccount.AccountType

                    If rAccount.AccountType = rdoAccountType.atExchange Then

                        RDOExchange = CType(rAccount, RDOExchangeAccount)
                        MDBExchangeStore = RDOExchange.PrimaryStore

                        createLogEntry(LogEntryType.Debug, "Set primary exchange store ID", MDBExchangeStore.EntryID)
                        Return MDBExchangeStore.EntryID
                    Else
                        createLogEntry(LogEntryType.Debug, "Account not Exchange", rAccount.AccountType)
                    End If

                Catch ex As Exception
                    createLogEntry(LogEntryType.ErrorNotify, "error getting exchange account folder", , ex)
                Finally
                    If MDBExchangeStore IsNot Nothing Then
                        Marshal.ReleaseComObject(MDBExchangeStore)
                        MDBExchangeStore = Nothing
                    End If
                    If rAccount IsNot Nothing Then
                        Marshal.ReleaseComObject(rAccount)
                        rAccount = Nothing
                    End If
                End Try

            Else
                createLogEntry(LogEntryType.Debug, "No accounts")
            End If

        Catch ex As Exception
            createLogEntry(LogEntryType.ErrorNotify, "general error", , ex)
            Return String.Empty
        Finally
            If MDBExchangeStore IsNot Nothing Then
                Marshal.ReleaseComObject(MDBExchangeStore)
                MDBExchangeStore = Nothing
            End If
            If RDOExchange IsNot Nothing Then
                Marshal.ReleaseComObject(RDOExchange)
                RDOExchange = Nothing
            End If
            If rOrderedAccounts IsNot Nothing Then
                Marshal.ReleaseComObject(rOrderedAccounts)
                rOrderedAccounts = Nothing
            End If
            If rAccounts IsNot Nothing Then
                Marshal.ReleaseComObject(rAccounts)
                rAccounts = Nothing
            End If
        End Try
        Return String.Empty
    End Function

    Sub get_redirect_folders(entryID As String)
        ' (HashSet<Entry ID>, HashSet<Store ID>)

        Dim dataRDOSession As RDOSession = Nothing
        Dim rRules As IRDORules = Nothing
        Dim rRule As RDORule = Nothing
        Dim MDBExchangeStore As RDOExchangeMailboxStore = Nothing
        Dim rActions As RDORuleActions = Nothing
        Dim rMoveOrCopyAction As RDORuleActionMoveorCopy = Nothing

        Try

            createLogEntry(LogEntryType.Debug, "Starting new session to get rules")

            ' redirect_folders is keyed by String, so the integer keys 2 and 0 are converted to
            ' "2" and "0". Readers must use the same keys. Both sets are replaced before any rule
            ' is read, so a failure leaves them empty rather than stale.
            redirect_folders(2) = New HashSet(Of String)
            redirect_folders(0) = New HashSet(Of String)

            createLogEntry(LogEntryType.Debug, "Cleared redirect_folders HashSet")

            dataRDOSession = RedemptionLoader.new_RDOSession
            createLogEntry(LogEntryType.Debug, "Logging on with profile", exchange_profile_name)
            ' A separate session is logged on to the same profile, so reading rules does not go
            ' through the add-in's shared session. It is logged off and released in the Finally
            ' block.
            dataRDOSession.Logon(exchange_profile_name,,, True,, True)

            Try
                ' If the store cannot be opened, MDBExchangeStore stays Nothing and the rules
                ' block below is skipped.
                MDBExchangeStore = DirectCast(dataRDOSession.GetStoreFromID(entryID, MDB_ONLINE Or MAPI_BEST_ACCESS), RDOExchangeMailboxStore)
                createLogEntry(LogEntryType.Debug, "Opened user Exchange store with MDB_ONLINE flag")
            Catch ex As Exception
                createLogEntry(LogEntryType.ErrorNotify, "error user Exchange store with MDB_ONLINE flag", , ex)
                MDBExchangeStore = Nothing
            End Try


            Try

                If MDBExchangeStore IsNot Nothing AndAlso Settings.SyncRedirectFolders Then
                    rRules = MDBExchangeStore.Rules
                    createLogEntry(LogEntryType.Debug, "Retrieved user rules object")

                    If rRules.Count = 0 Then
                        has_inbox_rules = False
                    Else
                        createLogEntry(LogEntryType.Debug, "User has rules", rRules.Count)
                        For i As Integer = 1 To rRules.Count
                            Try
                                rRule = rRules.Item(i)
                                ' has_inbox_rules becomes True when any rule exists, even if no
                                ' rule moves mail. Only enabled rules with an enabled move action
                                ' add folders.
                                has_inbox_rules = True
                                rActions = rRule.Actions
                                rMoveOrCopyAction = rActions.MoveToFolder
                                If rRule.Enabled = True AndAlso rMoveOrCopyAction.Enabled = True Then
                                    ' Takes 44 characters starting at the 45th (1-based) of the
                                    ' rule's target folder entry ID. The full entry ID is kept
                                    ' under key 0 and this slice under key 2.
                                    Dim storeID As String = Mid(rMoveOrCopyAction.FolderEntryID, 45, 44)
                                    redirect_folders(2).Add(storeID)
                                    redirect_folders(0).Add(rMoveOrCopyAction.FolderEntryID)
                                End If

                            Catch ex As Exception
                                createLogEntry(LogEntryType.ErrorNoNotifyNoAlert, "error getting redirect folder", , ex)
                            Finally
                                If rMoveOrCopyAction IsNot Nothing Then
                                    Marshal.ReleaseComObject(rMoveOrCopyAction)
                                    rMoveOrCopyAction = Nothing
                                End If
                                If rActions IsNot Nothing Then
                                    Marshal.ReleaseComObject(rActions)
                                    rActions = Nothing
                                End If
                                If rRule IsNot Nothing Then
                                    Marshal.ReleaseComObject(rRule)
                                    rRule = Nothing
                                End If
                            End Try
                        Next
                    End If

                    createLogEntry(LogEntryType.Runtime, "User redirect rules", has_inbox_rules)

                End If

            Catch ex As Exception
                createLogEntry(LogEntryType.ErrorNoNotifyNoAlert, "error getting rules", , ex)
            End Try

        Catch ex As Exception
            createLogEntry(LogEntryType.ErrorNotify, "general error", , ex)
        Finally
            ' The Logoff call is wrapped in its own Try because dataRDOSession is still Nothing if
            ' creating the session threw.
            Try
                dataRDOSession.Logoff()
            Catch ex As Exception
                createLogEntry(LogEntryType.Debug, "internal error", , ex)
            End Try

            If rRules IsNot Nothing Then
                Marshal.ReleaseComObject(rRules)
                rRules = Nothing
            End If
            If MDBExchangeStore IsNot Nothing Then
                Marshal.ReleaseComObject(MDBExchangeStore)
                MDBExchangeStore = Nothing
            End If
            If dataRDOSession IsNot Nothing Then
                Marshal.ReleaseComObject(dataRDOSession)
                dataRDOSession = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Turns an extracted record into an upload entry appended to emails. The return value tells
    ''' the caller whether the item was queued, was already synced, or was rejected.
    ''' </summary>
    Function process_email_data(ByRef msg As temp_email_data, ByRef emails As List(Of ZenmeTroAPI.af.emailData), ByRef badEmails As ZenmeTroAPI.af.badEmails, temp_lastEmailSyncTime As Date, Optional ByVal manualUpload As Boolean = False) As MailUploadStatus

        Dim tempEmail As ZenmeTroAPI.af.emailData
        Dim emailSpending As New Stopwatch
        Dim lastEmailSyncTimeToCheck As Date
        Dim uploadStatus As MailUploadStatus = MailUploadStatus.DenyUpload

        Try
            emailSpending.Start()

            If msg.ignore = True Then
                'email was ignored
                If msg.is_email = False Then
                    badEmails.unsupported_type += 1
                    createLogEntry(LogEntryType.Debug, "email not uploaded, not email", "unique_email_ID:" & msg.email_unique_email_id & "; TS_tracking_ID: " & msg.email_TS_tracking_ID & "; Ref_ID: " & msg.email_messageID & "; Ref_timestamp: " & msg.email_timestamp,)
                ElseIf msg.is_draft Then
                    badEmails.no_t += 1
                    createLogEntry(LogEntryType.Debug, "email not uploaded, is draft", "unique_email_ID:" & msg.email_unique_email_id & "; TS_tracking_ID: " & msg.email_TS_tracking_ID & "; Ref_ID: " & msg.email_messageID & "; Ref_timestamp: " & msg.email_timestamp)
                ElseIf msg.noSender = True Then
                    badEmails.no_s += 1
                    createLogEntry(LogEntryType.Debug, "email not uploaded, no sender", "unique_email_ID:" & msg.email_unique_email_id & "; TS_tracking_ID: " & msg.email_TS_tracking_ID & "; Ref_ID: " & msg.email_messageID & "; Ref_timestamp: " & msg.email_timestamp,)
                ElseIf msg.bad_sender = True Then
                    badEmails.bad_s += 1
                    createLogEntry(LogEntryType.Debug, "email not uploaded, bad sender", "unique_email_ID:" & msg.email_unique_email_id & "; TS_tracking_ID: " & msg.email_TS_tracking_ID & "; Ref_ID: " & msg.email_messageID & "; Ref_timestamp: " & msg.email_timestamp,)
                ElseIf msg.bad_subject = True Then
                    badEmails.bad_sub += 1
                    createLogEntry(LogEntryType.Debug, "email not uploaded, bad subject", "unique_email_ID:" & msg.email_unique_email_id & "; TS_tracking_ID: " & msg.email_TS_tracking_ID & "; Ref_ID: " & msg.email_messageID & "; Ref_timestamp: " & msg.email_timestamp,)
                ElseIf msg.email_timestamp < lastEmailSyncTime Then
                    createLogEntry(LogEntryType.Debug, "email not uploaded, older email", "unique_email_ID:" & msg.email_unique_email_id & "; TS_tracking_ID: " & msg.email_TS_tracking_ID & "; Ref_ID: " & msg.email_messageID & "; Ref_timestamp: " & msg.email_timestamp,)
                Else
                    createLogEntry(LogEntryType.Debug, "email not uploaded, ignore list", "unique_email_ID:" & msg.email_unique_email_id & "; TS_tracking_ID: " & msg.email_TS_tracking_ID & "; Ref_ID: " & msg.email_messageID & "; Ref_timestamp: " & msg.email_timestamp,)
                End If

                ' Every ignored item is rejected here, so no later check sees an item with ignore
                ' set. The counters record only the first matching reason, in this order.
                Return MailUploadStatus.DenyUpload
            End If

            ' A Date compared with Nothing is compared with Date.MinValue. An unset
            ' temp_lastEmailSyncTime therefore falls back to the module-wide lastEmailSyncTime.
            If Not temp_lastEmailSyncTime = Nothing Then
                lastEmailSyncTimeToCheck = temp_lastEmailSyncTime
            Else
                lastEmailSyncTimeToCheck = lastEmailSyncTime
            End If

            ' Mail at or before the checkpoint returns Uploaded rather than DenyUpload, so the
            ' caller counts it as done rather than rejected. Manual uploads skip this check.
            If manualUpload = False AndAlso msg.email_timestamp <= lastEmailSyncTimeToCheck Then
                If msg.email_timestamp = lastEmailSyncTimeToCheck Then
                    createLogEntry(LogEntryType.Debug, "email not uploaded, timestamp same", "unique_email_ID:" & msg.email_unique_email_id & "; TS_tracking_ID: " & msg.email_TS_tracking_ID & "; Ref_ID: " & msg.email_messageID & "; Ref_timestamp: " & msg.email_timestamp,)
                ElseIf msg.email_timestamp = Nothing Then
                    createLogEntry(LogEntryType.Debug, "email not uploaded, timestamp zero", "unique_email_ID:" & msg.email_unique_email_id & "; TS_tracking_ID: " & msg.email_TS_tracking_ID & "; Ref_ID: " & msg.email_messageID & "; Ref_timestamp: " & msg.email_timestamp,)
                Else
                    createLogEntry(LogEntryType.Debug, "email not uploaded, timestamp earlier", "unique_email_ID:" & msg.email_unique_email_id & "; TS_tracking_ID: " & msg.email_TS_tracking_ID & "; Ref_ID: " & msg.email_messageID & "; Ref_timestamp: " & msg.email_timestamp,)
                End If
                Return MailUploadStatus.Uploaded
            End If

            tempEmail = New ZenmeTroAPI.af.emailData

            If emails Is Nothing Then
                emails = New List(Of ZenmeTroAPI.af.emailData)
            End If

            'Populate tempEmail with the values from temp_email_data (Previously mail item data called from Redemption)
            tempEmail.attachments = msg.email_attachments
            tempEmail.folder = msg.email_folder
            tempEmail.ignore = msg.ignore
            tempEmail.message_id = msg.email_messageID
            tempEmail.ts_email_id = msg.email_unique_email_id
            tempEmail.TS_tracking_ID = msg.email_TS_tracking_ID
            If Not msg.email_attachments Is Nothing Then
                tempEmail.num_attachments = msg.email_attachments.Count
            End If
            tempEmail.recall = msg.email_recallTime
            tempEmail.recipients = msg.email_recipients
            If Not msg.email_recipients Is Nothing Then
                tempEmail.recip_count = msg.email_recipients.Count
            End If
            tempEmail.reply_to = msg.email_replyToID
            tempEmail.sender = msg.email_sender
            tempEmail.subject = msg.email_subject
            tempEmail.timestamp = msg.email_timestamp
            tempEmail.spread = msg.spread

            Dim tempBody As String = If(msg.email_body, String.Empty)
            ' The count is taken after trimming. A body of "  hi " followed by a line break counts
            ' as 2; a missing body counts as 0.
            tempEmail.BodyCharCount = tempBody.Trim.Length

            tempEmail.regex_filters_return = get_regex_filters(msg.email_body, msg.email_html_body, msg.email_header, msg.email_subject,
                                                               msg.email_attachments)

            'setup the email data as well as the thread data
            If tempEmail.sender IsNot Nothing AndAlso tempEmail.sender.address = UserName Then
                emails.Add(tempEmail)
                uploadStatus = MailUploadStatus.AwaitingUpload
            ElseIf tempEmail.message_id <> lastEmailSyncID AndAlso tempEmail.message_id <> String.Empty Then
                'The last email that was synced would get duplicated in the index if uploaded again, and an empty message_id indicates that this is likely not an email.
                emails.Add(tempEmail)
                uploadStatus = MailUploadStatus.AwaitingUpload
            ElseIf manualUpload = True Then
                'If Manual Upload, then we want to upload even if lastEmailSyncID is equal to tempEmail.message_id
                emails.Add(tempEmail)
                uploadStatus = MailUploadStatus.AwaitingUpload
            End If

        Catch ex As Exception
            createLogEntry(LogEntryType.ErrorNotify, "general error", , ex, , msg.email_TS_tracking_ID)
        Finally
            Try
                If emailSpending IsNot Nothing Then
                    emailSpending.Stop()
                    tempEmail = Nothing
                    createLogEntry(LogEntryType.Runtime, "process_email_data Timer = " & emailSpending.ElapsedMilliseconds)
                    emailSpending = Nothing
                End If
            Catch ex As Exception
                createLogEntry(LogEntryType.ErrorNotify, "general error", , ex)
            End Try
        End Try
        ' DenyUpload is also returned when no branch above matched, for example a received email
        ' whose message_id equals lastEmailSyncID outside a manual upload. It is also returned on
        ' an exception raised before the status was set.
        Return uploadStatus
    End Function

    Sub sortEmails(ByRef emails As List(Of ZenmeTroAPI.af.emailData))
        ' Sorts in place by timestamp, oldest first.
        emails.Sort(Function(x, y)
                        If (IsNothing(x.timestamp) AndAlso IsNothing(y.timestamp)) Then
                            Return 0
                        ElseIf (IsNothing(x.timestamp)) Then
                            Return -1
                        ElseIf (IsNothing(y.timestamp)) Then
                            Return 1
                        Else
                            Return x.timestamp.CompareTo(y.timestamp)
                        End If
                    End Function)
    End Sub

    Public Class regexTimings
        Public regex_timings As New Dictionary(Of String, timings)
        Structure timings
            Dim max_time As Long
            Dim total_time As Long
            Dim total_scanned As Long
            Dim average_time As Single
        End Structure
        ''' <summary>
        ''' The time is added to the key's totals and to the overall total_time. A key called with
        ''' 10 and then 30 ms has max 30, total 40, scanned 2 and average 20. "/" is floating
        ''' division, so 40 over 3 scans gives 13.33.
        ''' </summary>
        Sub update_timings(key As String, time As Integer)
            If regex_timings.ContainsKey(key) Then
                Dim x As timings = regex_timings(key)
                x.max_time = Math.Max(x.max_time, time)
                x.total_scanned += 1
                x.total_time += time
                x.average_time = CSng(x.total_time / x.total_scanned)
                regex_timings(key) = x
                ' total_emails takes the scan count of the key just updated, and average_scan_time
                ' divides the overall total_time by that count.
                total_emails = x.total_scanned
            Else
                Dim x As New timings
                x.max_time = time
                x.total_scanned = 1
                x.total_time = time
                x.average_time = CSng(x.total_time / x.total_scanned)
                regex_timings.Add(key, x)
                total_emails = x.total_scanned
            End If
            total_time += time
            average_scan_time = CSng(total_time / total_emails)
        End Sub

        Public average_scan_time As Single
        Public total_time As Long
        Public total_emails As Long
    End Class

    Public regex_stats As New regexTimings

    ''' <summary>
    ''' Checks run from cheapest to most costly and return as soon as an item is rejected, so
    ''' recipients, attachments and bodies are read only for mail that will be kept.
    ''' </summary>
    Function extract_data(ByRef mailItem As RDOMail, Optional manualUpload As Boolean = False) As temp_email_data
        Dim tempEmail As New temp_email_data
        Dim emailSpending As New Stopwatch
        Using mail As New Zenbetra.Outlook.Objects.Mail(mailItem, False)
            Try
                emailSpending.Start()

                'populate TS_tracking_ID
                tempEmail.email_TS_tracking_ID = get_TS_tracking_ID(mailItem)
                createLogEntry(LogEntryType.Debug, "Retrieved TS_tracking_ID", tempEmail.email_TS_tracking_ID)

                'populate email_type
                tempEmail.email_type = get_email_type(mailItem, tempEmail.email_TS_tracking_ID)

                'Populate tempEmail.email_messageID with data from MailItem, is the MessageID of the email, this can be
                'used on it's own or with timestamps to check that emails haven't been duplicated.
                tempEmail.email_messageID = get_messageID(mailItem)

                'Populate email_unique_email_id from Zenbetra Scribe database
                Dim persistedData As IPersistenceData = PersistenceFactory _
                    .Instance _
                    .GetPersistenceHelper(mailItem) _
                    .GetOrSetPersistedEmailData(mailItem, False)

                ' The persistence helper is called with False as its second argument; the unique
                ' ID and the entry ID below both come from that one record.
                tempEmail.email_unique_email_id = persistedData.UniqueEmailId

                ' Properties that don't exist are returned as empty strings.
                Dim syncCount As String = RDOHelper.GetUserProperty(mailItem, "ZenbetraSyncCount")

                ' ZenbetraSyncCount must hold an integer when present, or Convert.ToInt32 throws
                ' into the general handler.
                If String.IsNullOrEmpty(syncCount) Then
                    tempEmail.sync_count = -1 ' Default didn't exist value, this type of sync doesn't utilise this user value
                Else
                    tempEmail.sync_count = Convert.ToInt32(syncCount)
                End If
                tempEmail.entryID = persistedData.EntryId

                Zenbetra.MAPI.Helpers.ThrottleOnlineMode(5, connection_type)
                Dim emailType As String = tempEmail.email_type

                'If email is not an email item (Exchange report or email even system generated email, then don't process it. Also don't process sub types of item (appointments)
                'Java is not doing checks for IPM though (but code does check that Item = IPM, now wil look at the substring so ensure we get all IPM subtypes.
                If String.IsNullOrWhiteSpace(emailType) OrElse emailType.StartsWith("REPORT.IPM.NOTE.NDR", StringComparison.InvariantCultureIgnoreCase) _
                        OrElse Not (emailType.StartsWith("IPM.Note", StringComparison.InvariantCultureIgnoreCase) Or
                        emailType.StartsWith("IPM.Recall.Report.Failure", StringComparison.InvariantCultureIgnoreCase) Or
                        emailType.StartsWith("IPM.Recall.Report.Success", StringComparison.InvariantCultureIgnoreCase)) Then

                    tempEmail.is_email = False
                    tempEmail.ignore = True
                    createLogEntry(LogEntryType.Info, "item is not supported email type", emailType,)
                    Return tempEmail
                End If

                tempEmail.is_email = True

                tempEmail.email_sent_time = get_sent_time(mailItem, tempEmail.email_TS_tracking_ID)
                tempEmail.email_received_time = get_received_time(mailItem, tempEmail.email_TS_tracking_ID)


                ' The checkpoint cutoff applies only when both times are earlier than
                ' lastEmailSyncTime. Mail sent before the checkpoint but received after it still
                ' goes through. Manual uploads and the new upload queuing bypass this check.
                If Not (manualUpload Or Settings.UseNewUploadQueuing) AndAlso
                    tempEmail.email_sent_time < lastEmailSyncTime AndAlso tempEmail.email_received_time < lastEmailSyncTime Then

                    createLogEntry(LogEntryType.Runtime, "email sent or received before last upload")
                    tempEmail.ignore = True
                    tempEmail.email_timestamp = tempEmail.email_sent_time
                    Return tempEmail

                ElseIf tempEmail.email_sent_time <= Nothing Then
                    createLogEntry(LogEntryType.ErrorNoNotifyNoAlert, "email not sent yet")
                    tempEmail.ignore = True
                    tempEmail.is_draft = True
                    Return tempEmail

                ElseIf Not mailItem.Sent Then
                    createLogEntry(LogEntryType.ErrorNoNotifyNoAlert, "email not sent yet")
                    tempEmail.ignore = True
                    tempEmail.is_draft = True
                    Return tempEmail

                ElseIf Not manualUpload AndAlso zenmetro_count(mailItem) > 100 Then
                    tempEmail.ignore = True
                    Return tempEmail
                End If

                'Populate tempEmail.sender with data from MailItem, is the Address and Name of the Sender of the email.
                tempEmail.email_sender = get_sender(mailItem, tempEmail.email_TS_tracking_ID)

                Zenbetra.MAPI.Helpers.ThrottleOnlineMode(5, connection_type)

                If tempEmail.email_sender Is Nothing Then
                    createLogEntry(LogEntryType.ErrorNoNotifyNoAlert, "tempEmail.sender.address Is Nothing")
                    tempEmail.ignore = True
                    tempEmail.noSender = True
                    Return tempEmail

                ElseIf tempEmail.email_sender.address = String.Empty Then
                    createLogEntry(LogEntryType.ErrorNoNotifyNoAlert, "tempEmail.sender.address = """)
                    tempEmail.ignore = True
                    tempEmail.noSender = True
                    Return tempEmail

                ElseIf Not rgx.IsMatch(tempEmail.email_sender.address) Then
                    createLogEntry(LogEntryType.ErrorNoNotifyNoAlert, "rgx.IsMatch(tempEmail.sender.address) is false", tempEmail.email_sender.address)
                    tempEmail.ignore = True
                    tempEmail.noSender = True
                    Return tempEmail
                End If

                If do_upload_spreading Then
                    If tempEmail.email_sender.address = UserName Then
                        tempEmail.spread = True
                    Else
                        ' Mail from other senders that passes the hash check is skipped here, so
                        ' it is synced only through the sender's own copy. The sender's own mail
                        ' is flagged spread instead.
                        If Hash.HashManager.VerifyHashForMessage(mailItem) Then
                            tempEmail.ignore = True
                            createLogEntry(LogEntryType.Runtime, "item uploaded by sender", tempEmail.email_type,)
                            Return tempEmail
                        End If
                    End If
                End If

                'populate bad sender data
                If Not Settings.BlackLists.email_sender Is Nothing AndAlso
                        (Settings.BlackLists.email_sender.Contains(tempEmail.email_sender.address) Or
                         Settings.BlackLists.email_sender.Contains(Split(tempEmail.email_sender.address, "@")(1))) Then
                    tempEmail.ignore = True
                    tempEmail.bad_sender = True
                    Return tempEmail
                End If

                'Populate tempEmail.subject with data from MailItem, is the Subject of the email. Search blacklist against string
                Try
                    tempEmail.email_subject = mail.Subject
                Catch ex As Exception
                    createLogEntry(LogEntryType.ErrorNotify, "subject error", , ex)
                End Try

                'populate bad email title info
                If Not Settings.BlackLists.email_subject Is Nothing AndAlso
                    Settings.BlackLists.email_subject.Count > 0 AndAlso Not String.IsNullOrEmpty(tempEmail.email_subject) AndAlso
                    Settings.BlackLists.email_subject.Any(Function(x) tempEmail.email_subject.Contains(x)) Then

                    tempEmail.ignore = True
                    tempEmail.bad_subject = True
                    Return tempEmail
                End If

                'Populate tempEmail.reply_to with data from MailItem, is the E-Mail address replies should be sent to
                tempEmail.email_replyToID = mail.ReplyTo

                'Populate tempEmail.timestamp, check if sent or recieved date should be used.
                If tempEmail.email_sender.address = UserName Then
                    tempEmail.email_timestamp = tempEmail.email_sent_time
                Else
                    If tempEmail.email_received_time <= Nothing Then
                        tempEmail.email_timestamp = tempEmail.email_sent_time
                    Else
                        tempEmail.email_timestamp = tempEmail.email_received_time
                    End If
                End If

                ' Any timestamp later than the current UTC time is clamped to it, so a bad clock
                ' on the item cannot push the checkpoint into the future.
                If tempEmail.email_timestamp > Date.UtcNow Then
                    createLogEntry(LogEntryType.ErrorNoNotifyNoAlert, "email timestamp greater than now, was", tempEmail.email_timestamp)
                    tempEmail.email_timestamp = Date.UtcNow
                End If

                'Populate tempEmail.recall with data from MailItem, is the DateTime the recall email was sent or recieved (Depending on item type).
                tempEmail.email_recallTime = get_recallTime(mailItem)

                'Populate tempEmail.folder with data from MailItem, is the Folder from the Mailbox Root that the email exists in.
                tempEmail.email_folder = get_folder(mailItem)

                'Populate tempEmail.List(Of tempAttachment) with data from MailItem, is the file names of the Attachments
                tempEmail.email_attachments = get_attachments(mailItem, tempEmail.email_TS_tracking_ID, False)

                Zenbetra.MAPI.Helpers.ThrottleOnlineMode(5, connection_type)

                'Populate tempEmail.List(Of tempRecipient) with data from MailItem, is the amount and full list of all Recipients on the email.
                tempEmail.email_recipients = get_recipients(mailItem, tempEmail.email_TS_tracking_ID)

                'Populate tempEmail.body with data from MailItem, is the Body of the email.
                Try
                    tempEmail.email_body = mail.Body
                Catch ex As Exception
                    createLogEntry(LogEntryType.ErrorNotify, "body error", , ex)
                End Try

                tempEmail.email_html_body = get_html_body(mailItem)

                tempEmail.email_header = get_header(mailItem)

                Return tempEmail

            Catch ex As Exception
                ' On an exception, the partly filled record is returned with only the flags set so
                ' far. ignore is not set by this handler.
                createLogEntry(LogEntryType.ErrorNotify, "general error", , ex, , tempEmail.email_TS_tracking_ID)
            Finally
                Try
                    If emailSpending IsNot Nothing Then
                        emailSpending.Stop()
                        createLogEntry(LogEntryType.Debug, "extract_data Timer = " & emailSpending.ElapsedMilliseconds)
                        emailSpending = Nothing
                    End If
                Catch ex As Exception
                    createLogEntry(LogEntryType.ErrorNotify, "general error", , ex, , tempEmail.email_TS_tracking_ID)
                End Try
            End Try
        End Using

        Return tempEmail
    End Function

    ''' <summary>
    ''' Records an Ignored status under the email's unique ID. A failure is logged and not thrown,
    ''' so the caller carries on.
    ''' </summary>
    Public Sub MarkAsIgnoreStatus(ByRef mailItem As RDOMail, temp_return As temp_email_data)
        Try
            Dim ignoreEmailStatus As New Zenbetra.API.Model.Scribe.V1.Emails.Status.EmailStatus With {
                .Status = Zenbetra.API.Model.Scribe.V1.Emails.Status.EmailStatusType.Ignored,
                .Id = temp_return.email_unique_email_id
        }

            PersistenceFactory _
        .Instance _
        .GetPersistenceHelper(mailItem) _
        .AddTsEmailStatus(mailItem, ignoreEmailStatus)
        Catch ex As Exception
            createLogEntry(LogEntryType.ErrorNotify, "Unable to mark email status as ignore", , ex, , temp_return.email_TS_tracking_ID)
        End Try
    End Sub

    ''' <summary>
    ''' unsupported_type is not carried into the upload; only the five counts below are sent.
    ''' </summary>
    Function ConvertBadEmails(ByRef badEmails As ZenmeTroAPI.af.badEmails)
        Return New BadEmails() With {
                .NoRecipientCount = badEmails.no_r,
                .NoSenderCount = badEmails.no_s,
                .DraftEmailCount = badEmails.no_t,
                .BadSubjectCount = badEmails.bad_sub,
                .BadSenderCount = badEmails.bad_s
            }
    End Function
    Function uploadEmails(ByRef emails As List(Of ZenmeTroAPI.af.emailData), ByRef badEmails As ZenmeTroAPI.af.badEmails, ByRef ZenmeTroAPI As ZenmeTroAPI.af, syncMethod As String, Optional isManualUpload As Boolean = False) As Boolean

        Dim temp_emailsToSync As String = String.Empty
        Dim lastEmail_message_id As String = String.Empty

        Dim uploadLastEmail As New LastEmail
        Dim temp_updateEmailsOutputJson As String = String.Empty

        Dim temp_updateEmailsOutput As New ZenmeTroAPI.af.API_UpdateEmailsOutput
        Dim temp_updateEmailsInput As New EmailUpload


        Try

            ' An empty or missing batch still reports to the server, through update_last_search,
            ' so the bad-email counters and last search time are sent.
            If emails Is Nothing OrElse emails.Count = 0 Then
                'nothing to sync, or error
                createLogEntry(LogEntryType.Debug, "nothing to sync or error")
                update_last_search(badEmails, ZenmeTroAPI)
                manualSyncFlag = False
            Else

                'start sending emails to server
                createLogEntry(LogEntryType.Debug, "starting background worker, timer status", syncEmailsTimer.IsEnabled)

                If temp_updateEmailsInput Is Nothing Then
                    temp_updateEmailsInput = New EmailUpload
                End If
                temp_updateEmailsInput.Action = "update_email"
                temp_updateEmailsInput.ApiToken = CR_Token
                temp_updateEmailsInput.Username = UserName
                temp_updateEmailsInput.BadEmails = ConvertBadEmails(badEmails)
                temp_updateEmailsInput.AddinSyncMethod = syncMethod
                temp_updateEmailsInput.IsManualUpload = isManualUpload

                ' NoMoreToSync is set only for a batch smaller than uploadLimit. A full batch
                ' leaves it at its default, because more mail may follow.
                If emails.Count < uploadLimit Then
                    temp_updateEmailsInput.NoMoreToSync = Not moreToSyncFlag
                    createLogEntry(LogEntryType.Debug, "email count below limit", temp_updateEmailsInput.NoMoreToSync)
                End If


                ' With the new upload queuing, NoMoreToSync always comes from
                ' EmailSyncDaemon.FullSyncCompleted and overrides the value set from the batch
                ' size above.
                If Settings.UseNewUploadQueuing Then
                    temp_updateEmailsInput.NoMoreToSync = EmailSyncDaemon.FullSyncCompleted
                End If

                ' The newest email is seeded from the last list item and replaced only by a
                ' strictly later timestamp. For timestamps [10:00, 10:05, 10:05, 10:01] the seed
                ' is 10:01, the first 10:05 replaces it and the second does not, so the second
                ' item's message_id is sent.
                uploadLastEmail.MessageId = emails(emails.Count - 1).message_id
                uploadLastEmail.Timestamp = emails(emails.Count - 1).timestamp
                For Each tempEmail In emails
                    If tempEmail.timestamp > uploadLastEmail.Timestamp Then
                        uploadLastEmail.MessageId = tempEmail.message_id
                        uploadLastEmail.Timestamp = tempEmail.timestamp
                    End If
                Next

                temp_updateEmailsInput.LastSearchTimestamp = uploadLastEmail.Timestamp
                temp_updateEmailsInput.LastEmail = uploadLastEmail
                temp_updateEmailsInput.UploadCount = emails.Count

                For Each tempEmail In emails
                    If tempEmail.ignore = False AndAlso tempEmail.timestamp = Nothing Then
                        createLogEntry(LogEntryType.ErrorNotify, "Possible bad email being uploaded", Environment.StackTrace)
                    End If
                    If Not tempEmail.attachments Is Nothing Then
                        For Each tempAttachment In tempEmail.attachments
                            ' The bytes are emptied in place on the caller's attachment objects
                            ' before serializing, so attachment content never goes into the
                            ' upload.
                            tempAttachment.bytes = {}
                        Next
                    End If
                Next

                temp_emailsToSync = JsonConvert.SerializeObject(emails)

                temp_updateEmailsInput.Hostname = computer_name
                temp_updateEmailsInput.CompressedEmails = compressStringUpload(temp_emailsToSync,)

                temp_updateEmailsOutputJson = ZenmeTroAPI.updateEmails(temp_updateEmailsInput)

                If Not String.IsNullOrEmpty(temp_updateEmailsOutputJson) Then
                    Try
                        temp_updateEmailsOutput = JsonConvert.DeserializeObject(Of ZenmeTroAPI.af.API_UpdateEmailsOutput)(temp_updateEmailsOutputJson)
                    Catch ex As Exception
                        ' A response that cannot be parsed is treated as a failed sync (synccode
                        ' -1), not as an exception.
                        temp_updateEmailsOutput.synccode = -1
                    End Try

                    If temp_updateEmailsOutput.synccode = 0 Then
                        'update successful
                        Settings.IsAllowedToSync = temp_updateEmailsOutput.EnableSync
                        createLogEntry(LogEntryType.Info, $"Converting flag to allow syncing from update_email response to Settings, {NameOf(temp_updateEmailsOutput.EnableSync)}: {temp_updateEmailsOutput.EnableSync}",)

                        ' Manual uploads never move the sync checkpoint, and the checkpoint never
                        ' moves backwards. A batch whose newest timestamp is earlier than the
                        ' stored one leaves message_id and timestamp as they were.
                        If uploadLastEmail.Timestamp >= lastSyncOutput.timestamp And Not isManualUpload Then
                            lastSyncOutput.message_id = uploadLastEmail.MessageId
                            lastSyncOutput.timestamp = uploadLastEmail.Timestamp
                        End If

                        lastSyncOutput.synccode = 0
                        My.Computer.FileSystem.WriteAllText(LastSyncFilePath, JsonConvert.SerializeObject(temp_updateEmailsOutput), False)
                        createLogEntry(LogEntryType.Debug, "uploaded emails", temp_updateEmailsInput.UploadCount)

                    Else
                        createLogEntry(LogEntryType.Debug, "upload failed", temp_updateEmailsOutput.synccode)
                        ' A synccode of 4 clears startup_sync_done, so the next sync takes the
                        ' startup paths again, such as the ICS path even when IcsPeriodic is
                        ' "off".
                        If temp_updateEmailsOutput.synccode = 4 Then
                            startup_sync_done = False
                        End If
                        Return False
                    End If
                Else
                    createLogEntry(LogEntryType.Debug, "upload failed", "uploadEmailsOutput blank")
                    Return False
                End If

            End If

            Return True
        Catch ex As WebException
            createLogEntry(LogEntryType.ErrorNotify, "getting email data", , ex)
            Return False
        Catch ex As Exception
            createLogEntry(LogEntryType.ErrorNotify, "getting email data", , ex)
            Return False
        Finally

            ' emails and badEmails are ByRef, so clearing them here also sets the caller's
            ' variables to Nothing on every exit path. Callers must not read them after this call.
            temp_updateEmailsInput = Nothing
            emails = Nothing
            badEmails = Nothing


            createLogEntry(LogEntryType.Debug, "background process finished")


        End Try
    End Function
    Function update_last_search(ByRef badEmails As ZenmeTroAPI.af.badEmails, ByRef ZenmeTroAPI As ZenmeTroAPI.af) As Boolean

        Dim temp_updateEmailsOutputJson As String = String.Empty

        Dim temp_updateEmailsOutput As New ZenmeTroAPI.af.API_UpdateEmailsOutput
        Dim temp_updateEmailsInput As New EmailUpload


        Try

            createLogEntry(LogEntryType.Debug, "starting background worker, timer status", syncEmailsTimer.IsEnabled)

            temp_updateEmailsInput.Action = "update_email"
            temp_updateEmailsInput.ApiToken = CR_Token
            temp_updateEmailsInput.Username = UserName
            temp_updateEmailsInput.BadEmails = ConvertBadEmails(badEmails)
            temp_updateEmailsInput.NoMoreToSync = Not moreToSyncFlag

            createLogEntry(LogEntryType.Debug, "updating last_search_timestamp", last_search_time,)
            createLogEntry(LogEntryType.Debug, "more to sync", moreToSyncFlag,)

            ' This sends last_search_time rather than an email timestamp and never changes
            ' lastSyncOutput's message_id or timestamp.
            temp_updateEmailsInput.LastSearchTimestamp = last_search_time

            temp_updateEmailsInput.Hostname = computer_name

            temp_updateEmailsOutputJson = ZenmeTroAPI.updateEmails(temp_updateEmailsInput)

            If Not String.IsNullOrEmpty(temp_updateEmailsOutputJson) Then
                Try
                    temp_updateEmailsOutput = JsonConvert.DeserializeObject(Of ZenmeTroAPI.af.API_UpdateEmailsOutput)(temp_updateEmailsOutputJson)
                Catch ex As Exception
                    temp_updateEmailsOutput.synccode = -1
                End Try

                If temp_updateEmailsOutput.synccode = 0 Then
                    'update successful
                    lastSyncOutput.synccode = 0
                    Settings.IsAllowedToSync = temp_updateEmailsOutput.EnableSync
                    createLogEntry(LogEntryType.Info, $"Converting flag to allow syncing from update_email response to Settings, {NameOf(temp_updateEmailsOutput.EnableSync)}: {temp_updateEmailsOutput.EnableSync}",)

                    My.Computer.FileSystem.WriteAllText(LastSyncFilePath, JsonConvert.SerializeObject(temp_updateEmailsOutput), False)

                    createLogEntry(LogEntryType.Debug, "uploaded emails", temp_updateEmailsInput.UploadCount)

                Else
                    createLogEntry(LogEntryType.Debug, "upload failed", temp_updateEmailsOutput.synccode)
                    If temp_updateEmailsOutput.synccode = 4 Then
                        startup_sync_done = False
                    End If
                    Return False
                End If
            Else
                createLogEntry(LogEntryType.Debug, "upload failed", "uploadEmailsOutput blank")
                Return False
            End If

            Return True
        Catch ex As WebException
            createLogEntry(LogEntryType.ErrorNotify, "getting email data", , ex)
            Return False
        Catch ex As Exception
            createLogEntry(LogEntryType.ErrorNotify, "getting email data", , ex)
            Return False
        Finally

            temp_updateEmailsInput = Nothing
            badEmails = Nothing

            createLogEntry(LogEntryType.Debug, "background process finished")


        End Try
    End Function

    Sub update_progress(ByRef ZenmeTroAPI As ZenmeTroAPI.af, sync_type As String, folders_remaining_in_loop As Integer, folder_count As Integer,
        emails_remaining_in_loop As Integer, email_count As Integer, Optional startDate As Date = Nothing, Optional endDate As Date = Nothing)

        Try
            ' Progress is sent only during the initial sync, or when debug syncing is on.
            If Settings.HasAddinDebugSyncing Or Not Settings.HasFinishedInitialSyncing Then

                Dim input As New SyncProgressInput

                input.DaysToKeepOffline = account_DaysToKeepOffline
                input.MonthsToKeepOffline = account_MonthsToKeepOffline
                input.ExchangeConnectionMode = CStr(connection_type)

                input.FoldersRemainingInLoop = folders_remaining_in_loop
                input.FolderCount = folder_count
                input.EmailsRemainingInLoop = emails_remaining_in_loop
                input.EmailCount = email_count
                input.SyncType = sync_type

                input.Version = versionID
                input.AccountType = CStr(accountType)
                input.Username = UserName
                input.MachineName = computer_name
                input.HasRules = has_inbox_rules
                input.StartDate = startDate
                input.EndDate = endDate

                ' The empty Catch keeps a failure to serialize or log the input from stopping the
                ' progress call itself.
                Try
                    createLogEntry(LogEntryType.Debug, "update progress", Helper.HideApiToken(JsonConvert.SerializeObject(input)))
                Catch : End Try

                ZenmeTroAPI.sync_progress(input, CR_Token)
            End If

        Catch ex As Exception
            createLogEntry(LogEntryType.ErrorNoNotifyNoAlert, "error updating progress", , ex)
        End Try
    End Sub

    'mail data
    Function get_email_type(ByRef mailItem As RDOMail, TS_tracking_ID As String) As String
        Dim timer As New Stopwatch
        Try
            timer.Start()
            Return CStr(mailItem("http://schemas.microsoft.com/mapi/proptag/0x001A001F")) 'message class
        Catch ex As Exception
            createLogEntry(LogEntryType.ErrorNotify, "Error getting email type", , ex, , TS_tracking_ID)
            Return String.Empty
        Finally
            If timer IsNot Nothing Then
                timer.Stop()
                createLogEntry(LogEntryType.Debug, "timer =", timer.ElapsedMilliseconds)
                timer = Nothing
            End If
        End Try
    End Function

    Function get_sent_time(ByRef mailItem As RDOMail, TS_tracking_ID As String) As Date
        Dim timer As New Stopwatch
        Try
            timer.Start()
            Return CDate(mailItem("http://schemas.microsoft.com/mapi/proptag/0x00390040"))
        Catch ex As Exception
            createLogEntry(LogEntryType.ErrorNotify, "Error getting sent_time", , ex, , TS_tracking_ID)
            ' Nothing here is Date.MinValue. extract_data treats it as a draft.
            Return Nothing
        Finally
            If timer IsNot Nothing Then
                timer.Stop()
                createLogEntry(LogEntryType.Debug, "timer =", timer.ElapsedMilliseconds)
                timer = Nothing
            End If
        End Try
    End Function

    Function get_received_time(ByRef mailItem As RDOMail, TS_tracking_ID As String) As Date
        Dim timer As New Stopwatch
        Try
            timer.Start()
            Return CDate(mailItem("http://schemas.microsoft.com/mapi/proptag/0x0E060040"))
        Catch ex As Exception
            createLogEntry(LogEntryType.ErrorNotify, "Error getting received_time", , ex, , TS_tracking_ID)
            ' Nothing here is Date.MinValue. extract_data then uses the sent time as the
            ' timestamp.
            Return Nothing
        Finally
            If timer IsNot Nothing Then
                timer.Stop()
                createLogEntry(LogEntryType.Debug, "timer =", timer.ElapsedMilliseconds)
                timer = Nothing
            End If
        End Try
    End Function

    Function zenmetro_count(ByRef mailItem As RDOMail) As Integer
        Dim i As Integer = 0
        Dim rRecipients As RDORecipients = Nothing
        Dim timer As New Stopwatch

        Try
            timer.Start()
            rRecipients = mailItem.Recipients
            i = rRecipients.Count
            Return i
        Catch ex As Exception
            ' 0 is returned when the recipients cannot be read, so a read failure never trips the
            ' 100-recipient skip.
            Return i
        Finally
            If timer IsNot Nothing Then
                timer.Stop()
                createLogEntry(LogEntryType.Runtime, "timer =", timer.ElapsedMilliseconds)
                timer = Nothing
            End If
            If rRecipients IsNot Nothing Then
                Marshal.ReleaseComObject(rRecipients)
            End If
            rRecipients = Nothing
        End Try
    End Function

    Function get_sender(ByRef mailitem As RDOMail, TS_tracking_ID As String) As ZenmeTroAPI.af.sender
        Dim timer As New Stopwatch

        Try

            timer.Start()
            Return GetSenderAddressNameRedemption(mailitem, TS_tracking_ID)

        Catch ex As Exception

            ' On failure an empty sender is returned, not Nothing. extract_data then rejects it
            ' because the address is empty or fails rgx.
            Return New ZenmeTroAPI.af.sender

        Finally
            If timer IsNot Nothing Then
                timer.Stop()
                createLogEntry(LogEntryType.Runtime, "timer =", timer.ElapsedMilliseconds)
                timer = Nothing
            End If
        End Try
    End Function

    Function get_subject(ByRef mailitem As RDOMail) As String

        Dim timer As New Stopwatch
        Try
            timer.Start()
            If Not mailitem.Subject Is Nothing Then
                Return mailitem.Subject
            Else
                Return String.Empty
            End If
        Catch ex As Exception
            Return String.Empty
        Finally
            If timer IsNot Nothing Then
                timer.Stop()
                createLogEntry(LogEntryType.Runtime, "timer =", timer.ElapsedMilliseconds)
                timer = Nothing
            End If
        End Try
    End Function

    Function get_messageID(ByRef mailitem As RDOMail) As String
        Dim returnString As String = String.Empty
        Dim timer As New Stopwatch

        Try
            timer.Start()
            ' Empty when the property is missing. process_email_data treats an empty message_id as
            ' likely not an email unless the user sent it or the upload is manual.
            returnString = CStr(mailitem("http://schemas.microsoft.com/mapi/proptag/0x1035001F")) 'Message header-ID

            If Not returnString Is Nothing Then
                Return returnString
            Else
                Return String.Empty
            End If
        Catch ex As Exception
            Return String.Empty
        Finally
            If timer IsNot Nothing Then
                timer.Stop()
                createLogEntry(LogEntryType.Debug, "timer =", timer.ElapsedMilliseconds)
                timer = Nothing
            End If

        End Try
    End Function

    Function get_TS_tracking_ID(ByRef mailitem As RDOMail) As String
        Dim returnString As String = String.Empty
        Dim timer As New Stopwatch

        Try
            timer.Start()
            ' Read as a named MAPI string property; empty when the item does not carry it or it
            ' cannot be read.
            returnString = CStr(mailitem("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-TS-tracking-ID"))


            If Not returnString Is Nothing Then
                Return returnString
            Else
                Return String.Empty
            End If
        Catch ex As Exception
            Return String.Empty
        Finally
            If timer IsNot Nothing Then
                timer.Stop()
                createLogEntry(LogEntryType.Debug, "timer =", timer.ElapsedMilliseconds)
                timer = Nothing
            End If
        End Try
    End Function

    Function get_recallTime(ByRef mailitem As RDOMail) As Date
        Dim timer As New Stopwatch

        Try
            timer.Start()
            Return CDate(mailitem("http://schemas.microsoft.com/mapi/proptag/0x818D0040")) 'PidLidRecallTime
        Catch ex As Exception
            ' A missing recall time gives Nothing, that is Date.MinValue.
            Return Nothing
        Finally
            If timer IsNot Nothing Then
                timer.Stop()
                createLogEntry(LogEntryType.Debug, "timer =", timer.ElapsedMilliseconds)
                timer = Nothing
            End If
        End Try
    End Function

    Function get_folder(ByRef mailitem As RDOMail) As String

        Dim mailFolder As RDOFolder = Nothing
        Dim timer As New Stopwatch

        Try
            timer.Start()
            ' Only the immediate folder's display name is returned, not a path. An item whose
            ' parent is not a folder gives an empty string.
            mailFolder = TryCast(mailitem.Parent, RDOFolder)

            If mailFolder IsNot Nothing Then
                Return mailFolder.Name
            Else
                Return String.Empty
            End If

        Catch ex As Exception
            Return String.Empty
        Finally
            If timer IsNot Nothing Then
                timer.Stop()
                createLogEntry(LogEntryType.Runtime, "timer =", timer.ElapsedMilliseconds)
                timer = Nothing
            End If
            If mailFolder IsNot Nothing Then
                Marshal.ReleaseComObject(mailFolder)
                mailFolder = Nothing
            End If
        End Try

    End Function

    Function get_attachments(ByRef mailitem As RDOMail, TS_tracking_ID As String, Optional ByVal get_is_encrypted As Boolean = False) As List(Of ZenmeTroAPI.af.attachment)

        Dim rAttachments As RDOAttachments = Nothing
        Dim rAttachment As RDOAttachment = Nothing
        Dim mainstream As MemoryStream = Nothing

        Dim Attachments As New List(Of ZenmeTroAPI.af.attachment)

        Dim timer As New Stopwatch

        Try
            timer.Start()

            rAttachments = mailitem.Attachments

            If rAttachments.Count > 0 Then

                Dim x As ZenmeTroAPI.af.attachment
                Dim arraySelector As Integer

                arraySelector = 0

                Dim tempRDOAttachmentContentId As String = String.Empty

                For index As Integer = 1 To rAttachments.Count

                    Try
                        rAttachment = rAttachments(index)

                        Try
                            tempRDOAttachmentContentId = String.Empty
                            tempRDOAttachmentContentId = CStr(rAttachment("http://schemas.microsoft.com/mapi/proptag/0x3712001E"))
                        Catch ex1 As Exception
                            tempRDOAttachmentContentId = String.Empty
                        End Try

                        ' Attachments whose content ID names an image file are skipped as inline
                        ' images. Attachments with no content ID are always kept.
                        If tempRDOAttachmentContentId = String.Empty OrElse (Not (tempRDOAttachmentContentId.Contains(".jpg") OrElse tempRDOAttachmentContentId.Contains(".png") OrElse
                                           tempRDOAttachmentContentId.Contains(".jpeg") OrElse tempRDOAttachmentContentId.Contains(".bmp") OrElse
                                           tempRDOAttachmentContentId.Contains(".tif") OrElse tempRDOAttachmentContentId.Contains(".gif"))) Then

                            x = New ZenmeTroAPI.af.attachment
                            x.name = rAttachment.FileName
                            x.extension = Path.GetExtension(rAttachment.FileName)
                            ' The size is in decimal megabytes: 2,500,000 bytes gives 2.5.
                            x.size = CSng(rAttachment.Size / 1000000)

                            If get_is_encrypted Then
                                mainstream = AttachmentScanning.getStream(rAttachment)
                                ' The Office types are matched by Contains on the whole name, not
                                ' by extension, so "a.docx.zip" also skips the zip encryption test
                                ' and goes to the generic password check.
                                If Not msFileTypes.Any(Function(e) x.name.Contains(e)) AndAlso AttachmentScanning.IsCompressedData(mainstream) Then
                                    ' The file extension checked above is an office 2016 or 2010 document, both of which are '
                                    ' actually zip files and consist of many flat files compressed in a zip. These are ' 
                                    ' compressed, however for the move to local scanning the compressed files within the '
                                    ' zip are being scanned so these need to not be checked with the zip file '
                                    x.is_enc = AttachmentScanning.ZipUsesEncryption(mainstream)
                                ElseIf x.extension = ".pdf" Then
                                    x.is_enc = AttachmentTest.isPasswordProtectedPDF(AttachmentScanning.getStream(rAttachment))
                                Else
                                    x.is_enc = AttachmentTest.IsPasswordProtected(AttachmentScanning.getStream(rAttachment))
                                End If
                            End If
                            Attachments.Add(x)
                            arraySelector = arraySelector + 1
                            x = Nothing

                        End If

                    Catch ex As Exception
                        createLogEntry(LogEntryType.ErrorNoNotifyNoAlert, "looping attachments", , ex, , TS_tracking_ID)
                    Finally
                        If rAttachment IsNot Nothing Then
                            Marshal.ReleaseComObject(rAttachment)
                        End If
                        rAttachment = Nothing
                    End Try
                Next

            End If
            Return Attachments

        Catch ex As Exception
            Return Attachments
        Finally
            If timer IsNot Nothing Then
                timer.Stop()
                createLogEntry(LogEntryType.Debug, "timer =", timer.ElapsedMilliseconds)
                timer = Nothing
            End If
            If rAttachments IsNot Nothing Then
                Marshal.ReleaseComObject(rAttachments)
            End If
            rAttachments = Nothing
        End Try


    End Function

    Function get_recipients(mailitem As RDOMail, TS_tracking_ID As String) As List(Of ZenmeTroAPI.af.contact)
        Dim rRecipients As RDORecipients = Nothing
        Dim rRecipient As RDORecipient = Nothing
        Dim Recipients As New List(Of ZenmeTroAPI.af.contact)
        Dim timer As New Stopwatch

        Try
            timer.Start()

            rRecipients = mailitem.Recipients

            For index As Integer = 1 To rRecipients.Count

                Try
                    rRecipient = rRecipients(index)
                    If Not rRecipient Is Nothing Then
                        Dim recipientContact As ZenmeTroAPI.af.contact = convert_recipient_to_contact(rRecipient)
                        ' Recipients are added only when the list does not already contain an
                        ' equal contact. An address that fails rgx still yields a contact, with no
                        ' fields set.
                        If Not Recipients.Contains(recipientContact) Then Recipients.Add(recipientContact)
                    End If
                Catch ex As Exception
                    createLogEntry(LogEntryType.Runtime, "Error looping recipient", , ex, , TS_tracking_ID)
                Finally
                    If rRecipient IsNot Nothing Then
                        rRecipient.ReleaseComObject()
                    End If
                End Try
            Next

            ' The receiving mailbox appears in no recipient list when it was only blind-copied. It
            ' is added as a BCC recipient only when its address appears on a Bcc header line.
            Dim bccContact As ZenmeTroAPI.af.contact = convert_receiver_to_bcc_contact(mailitem, TS_tracking_ID)
            If Not bccContact Is Nothing AndAlso is_contact_in_bcc(mailitem, bccContact, TS_tracking_ID) Then
                Recipients.Add(bccContact)
            End If

            If Not Recipients.Any() Then
                createLogEntry(LogEntryType.Info, "There were no recipients found in the mail item.", Nothing, Nothing, Nothing, TS_tracking_ID)
            End If

            Return Recipients

        Catch ex As Exception
            createLogEntry(LogEntryType.ErrorNoNotifyNoAlert, "Error getting recipients", , ex, , TS_tracking_ID)
            Return Recipients
        Finally
            If timer IsNot Nothing Then
                timer.Stop()
                createLogEntry(LogEntryType.Debug, "timer =", timer.ElapsedMilliseconds)
                timer = Nothing
            End If
            If rRecipients IsNot Nothing Then
                Marshal.ReleaseComObject(rRecipients)
                rRecipients = Nothing
            End If
        End Try

    End Function

    Private Function is_contact_in_bcc(mailItem As RDOMail, contact As ZenmeTroAPI.af.contact, tsTrackingId As String) As Boolean
        If mailItem Is Nothing Then
            Return False
        End If

        If contact Is Nothing OrElse String.IsNullOrWhiteSpace(contact.address) Then
            Return False
        End If

        Dim mailHeaders As String = mailItem("http://schemas.microsoft.com/mapi/proptag/0x007D001F")?.ToString()
        Try

            If Not String.IsNullOrWhiteSpace(mailHeaders) Then
                ' The pattern needs a line break before "Bcc: " and another after it. ".*" does
                ' not cross lines, so only that single header line is searched, and a Bcc line at
                ' the very start or end of the headers is not matched.
                Dim bccRegex As New Regex(String.Format("{0}Bcc: .*{0}", Environment.NewLine), RegexOptions.IgnoreCase)
                For Each match As Match In bccRegex.Matches(mailHeaders)
                    If CultureInfo.InvariantCulture.CompareInfo.IndexOf(match?.Value, contact.address, CompareOptions.IgnoreCase) >= 0 Then
                        Return True
                    End If
                Next
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.ErrorNotify, "Error checking if the receiver of the mail item is in the BCC header.", , ex, , tsTrackingId)
        End Try

        Return False
    End Function

    Private Function convert_receiver_to_bcc_contact(mailItem As RDOMail, tsTrackingId As String) As ZenmeTroAPI.af.contact
        Try
            Dim outputContact As New ZenmeTroAPI.af.contact With {
                    .address = mailItem("http://schemas.microsoft.com/mapi/proptag/0x5D08001F"),
                    .name = mailItem.ReceivedByName,
                    .recipient_type = 3 'The receiver is always a BCC recipient, there is no other way to be a recipient of the mail
                }
            Return outputContact
        Catch ex As Exception
            createLogEntry(LogEntryType.ErrorNotify, "Error converting the receiver of the mail item to type contact", , ex, , tsTrackingId)
        End Try

        Return Nothing
    End Function

    Private Function convert_recipient_to_contact(recipient As RDORecipient) As ZenmeTroAPI.af.contact
        Dim recipientAddress As String = getRecipientSMTPAddressRedemption(recipient)
        ' Recipient names are lower-cased and trimmed so that display-name case does not create
        ' different contacts.
        Dim recipientName As String = Trim(LCase(recipient.Name))

        Dim outputContact As New ZenmeTroAPI.af.contact

        ' Only addresses that match rgx fill the contact. Otherwise recipient_type, address and
        ' name keep their defaults.
        If Not String.IsNullOrEmpty(recipientAddress) AndAlso rgx.IsMatch(recipientAddress) Then
            outputContact.recipient_type = recipient.Type
            outputContact.address = recipientAddress
            outputContact.name = recipientName
        End If

        Return outputContact
    End Function

    Function get_html_body(ByRef mailitem As RDOMail) As String
        Dim tempBody As String = String.Empty
        Dim timer As New Stopwatch

        Try
            timer.Start()
            tempBody = mailitem.HTMLBody

            ' A missing HTML body is normalized to an empty string, never Nothing.
            If String.IsNullOrEmpty(tempBody) Then
                tempBody = String.Empty
            End If

            Return tempBody
        Catch ex As Exception
            Return String.Empty
        Finally
            If timer IsNot Nothing Then
                timer.Stop()
                createLogEntry(LogEntryType.Runtime, "timer =", timer.ElapsedMilliseconds)
                timer = Nothing
            End If
        End Try
    End Function

    Function get_header(ByRef mailItem As RDOMail) As String
        Dim returnString As String = String.Empty
        Dim timer As New Stopwatch

        Try
            timer.Start()
            Return CStr(mailItem("http://schemas.microsoft.com/mapi/proptag/0x007D001E")) 'PidTagTransportMessageHeaders

        Catch ex As Exception
            Return String.Empty
        Finally
            If timer IsNot Nothing Then
                timer.Stop()
                createLogEntry(LogEntryType.Debug, "timer =", timer.ElapsedMilliseconds)
                timer = Nothing
            End If
        End Try
    End Function

    Function get_regex_filters(email_body As String, html_email_body As String, email_header As String, email_subject As String, ByRef email_attachments As List(Of ZenmeTroAPI.af.attachment)) As Dictionary(Of String, List(Of String))
        Dim output_tags As New Dictionary(Of String, List(Of String))
        Dim email_attachmentNames As New List(Of String)
        Dim tag_list As List(Of String) = Nothing
        Dim timer As New Stopwatch
        Dim email_body_main As String = String.Empty
        Dim email_previous_body As String = String.Empty
        Try
            timer.Start()
            ' With no RegexHash configured, the result is an empty dictionary, never Nothing.
            If Not Settings.RegexHash Is Nothing AndAlso Settings.RegexHash.Count > 0 Then
                If Not email_attachments Is Nothing Then
                    email_attachmentNames = email_attachments.Select(Function(x) x.name).ToList()
                End If
                If email_body Is Nothing Then email_body = String.Empty
                If email_header Is Nothing Then email_header = String.Empty
                If email_subject Is Nothing Then email_subject = String.Empty

                ' splitEmailBody fills email_body_main and email_previous_body from the body. Both
                ' are passed to the regex check alongside the whole body.
                ZenmeTroAPI.af.splitEmailBody(email_body, email_body_main, email_previous_body)

                For Each tempFilterGroup In Settings.RegexHash
                    tag_list = Nothing
                    Try
                        tag_list = ZenmeTroAPI.af.check_AI_regex(tempFilterGroup.Value, email_header, email_body,
                                                                    email_body_main, email_previous_body,
                                                                    html_email_body, email_subject, email_attachmentNames,
                                                                    Nothing)
                    Catch
                        tag_list = Nothing
                    End Try
                    ' Each filter group key keeps its first non-empty tag list. A group whose
                    ' check throws contributes nothing, and the other groups are still checked.
                    If Not tag_list Is Nothing AndAlso tag_list.Count > 0 AndAlso Not output_tags.ContainsKey(tempFilterGroup.Key) Then output_tags.Add(tempFilterGroup.Key, tag_list)
                Next
            End If

            Return output_tags

        Catch ex As Exception
            Return output_tags
        Finally
            If timer IsNot Nothing Then
                timer.Stop()
                createLogEntry(LogEntryType.Runtime, "timer =", timer.ElapsedMilliseconds)
                timer = Nothing
            End If
        End Try


    End Function

    Public Sub getStore(ByRef rSession As RDOSession, ByRef imapStore As RDOStore)

        Dim rAccounts As RDOAccounts = Nothing
        Dim rAccount As RDOAccount = Nothing
        Dim tempIMAP As RDOIMAPAccount = Nothing
        Dim rOrderedAccounts As RDOAccountOrderList = Nothing

        ' This runs only for IMAP (type 1). If the first mail account is not IMAP, accountType is
        ' switched to 3 and imapStore is left unchanged.
        If accountType = 1 Then
            createLogEntry(LogEntryType.Runtime, "account type is 1, getting IMAP imapStore")
            Try

                rAccounts = rSession.Accounts
                rOrderedAccounts = rAccounts.GetOrder(rdoAccountCategory.acMail)

                If Not rOrderedAccounts Is Nothing And rOrderedAccounts.Count > 0 Then

                    rAccount = rOrderedAccounts(1)
                    Select Case rAccount.AccountType

                        Case rdoAccountType.atIMAP

                            createLogEntry(LogEntryType.Runtime, "IMAP account")

                            tempIMAP = CType(rAccount, RDOIMAPAccount)
                            ' The store is handed back ByRef and not released here; the caller
                            ' owns it.
                            imapStore = tempIMAP.Store

                        Case Else
                            createLogEntry(LogEntryType.Runtime, "Exchange account")
                            accountType = 3

                    End Select

                End If

            Catch ex As Exception
                createLogEntry(LogEntryType.ErrorNotify, "error getting store", , ex)
            Finally
                If rAccounts IsNot Nothing Then
                    Marshal.ReleaseComObject(rAccounts)
                    rAccounts = Nothing
                End If
                If rAccount IsNot Nothing Then
                    Marshal.ReleaseComObject(rAccount)
                    rAccount = Nothing
                End If
                If rOrderedAccounts IsNot Nothing Then
                    Marshal.ReleaseComObject(rOrderedAccounts)
                    rOrderedAccounts = Nothing
                End If
                If tempIMAP IsNot Nothing Then
                    Marshal.ReleaseComObject(tempIMAP)
                    tempIMAP = Nothing
                End If
            End Try

        End If

    End Sub

End Module
