' Runs the add-in's long-running jobs on BackgroundWorker threads: scanning mail for upload,
' pulling the rules database, the startup update check, and the last-sync lookup that feeds an
' advanced search. Each DoWork handler reads module-wide state such as CanSync, Settings,
' DebuggingFlags and the RDO session. Each RunWorkerCompleted handler resets flags such as
' syncInProcess, manualSyncFlag and getLastSyncTracker, then rearms the timer that drives the next
' run. The two email scans share one pipeline: open an RDO message, extract_data,
' process_email_data, collect status keys, upload in batches of uploadLimit, and hand the keys to
' the status poller. A successful update check is what arms the cleanup, rule-sync and email-sync
' timers in this module.
#Region "Imports"

Imports System.Drawing
Imports System.ComponentModel
Imports System.Threading
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.DateTime
Imports System.Math
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Collections.ObjectModel
Imports Newtonsoft.Json 'this is the free json library (found using nuget)
Imports Microsoft.Office.Core
Imports Microsoft.Win32
Imports Zenbetra.Outlook.DB
Imports Zenbetra.MAPI
Imports Zenbetra.Defenders
Imports TItem = Microsoft.Office.Interop.Outlook.MailItem
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports NLog
Imports AddinExpress.MSO
Imports AddinExpress.OL
Imports ZenmeTro.UserExperienceWindow
Imports ZenmeTro.ICS
Imports ZenmeTro.ZenbetraInstallerMod
Imports ZenmeTro.SetupResources1
Imports OutlookUtils
Imports Outlook.Extensions
Imports Zenbetra.Common.Authentication
Imports Zenbetra.API.Auth
Imports Zenbetra.API.Client
Imports Redemption
Imports Newtonsoft.Json.Linq
Imports Zenbetra.Common.Windows
Imports Zenbetra.Outlook.Objects.Portal
Imports ZenmeTro.Elements.Items
Imports Zenbetra.API.Model
Imports Zenbetra.Common.FileTypes
Imports ZenmeTro.OfficeCompatibility
Imports Zenbetra.Common.Logging
Imports ZenmeTro.ThreadPrioritiser
Imports Zenbetra.Outlook.Extensions
Imports ZenmeTro.PersistenceFactoryImpl
Imports Zenbetra.Common.Enums
Imports Zenbetra.Outlook.Objects
Imports Zenbetra.API.Model.Scribe.V1
Imports Zenbetra.Windows.Forms
Imports Zenbetra.Outlook.Objects.New_RuleCreation
Imports ZenmeTro.Features
Imports Zenbetra.API.Model.Scribe.V1.Policy
Imports Zenbetra.Outlook.Objects.New_Features
Imports ElveNix.Utility
Imports System.Collections.Concurrent
Imports ZenmeTro.PersistenceHelper
Imports Zenbetra.Outlook.Objects.Email_Encryption
Imports Zenbetra.API.Model.Scribe.V1.Emails.Status
#End Region

Module BackgroundWorkers
    ''' <summary>
    ''' Each worker is a single module-level instance whose events are bound by the Handles clauses
    ''' below. BackgroundWorker.RunWorkerAsync throws while the same worker is still busy, so a job
    ''' must not be started again before its RunWorkerCompleted has run.
    ''' </summary>
    Public WithEvents SyncEmailsBackgroundWorker As New System.ComponentModel.BackgroundWorker
    Public WithEvents SyncRulesBackgroundWorker As New System.ComponentModel.BackgroundWorker
    Public WithEvents CheckUpdatesBackgroundWorker As New System.ComponentModel.BackgroundWorker
    Public WithEvents CheckEmailUpdateBackgroundWorker As New System.ComponentModel.BackgroundWorker
    Public WithEvents MAPICheckEmailUpdateBackgroundWorker As New System.ComponentModel.BackgroundWorker
    Public WithEvents ProcessAttachmentBackgroundWorker As New System.ComponentModel.BackgroundWorker
    Public WithEvents getProductsBackgroundWorker As New System.ComponentModel.BackgroundWorker

    Public WithEvents attachmentCheckWorker As New QueuedBackgroundWorker


#Region "sync"

    ' Sort by Timestamp
    Private Sub sortEmails(ByRef emails As List(Of ZenmeTroAPI.af.emailData))
        ' Sorts in place by timestamp, oldest first, and puts entries without a timestamp before
        ' all dated ones. For timestamps 5, Nothing, 3 the order becomes Nothing, 3, 5. List.Sort
        ' is not stable, so entries with equal timestamps may swap places.
        emails.Sort(Function(x, y)
                        If IsNothing(x.timestamp) AndAlso IsNothing(y.timestamp) Then
                            Return 0
                        ElseIf IsNothing(x.timestamp) Then
                            Return -1
                        ElseIf IsNothing(y.timestamp) Then
                            Return 1
                        Else
                            Return x.timestamp.CompareTo(y.timestamp)
                        End If
                    End Function)
    End Sub

    ''' <summary>
    ''' Walks every row of MyTable, which must already be filled before the worker starts, and
    ''' uploads qualifying emails in batches. For each row, the EntryID opens the message through
    ''' the store (accountType 1) or the session. extract_data reads the message, process_email_data
    ''' decides whether it is queued in emails, and the returned upload status decides whether the
    ''' message gets a poll key or is marked resolved. MyTable is released and cleared in Finally,
    ''' so each run consumes the table.
    ''' </summary>
    Private Sub SyncEmailsBackgroundWorker_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles SyncEmailsBackgroundWorker.DoWork

        Dim session As RDOSession = Nothing
        Dim rdomsg As RDOMail = Nothing
        Dim store As RDOStore = Nothing

        Dim ZenmeTro1 As New ZenmeTroAPI.af
        Dim outookRow As Outlook.Row = Nothing

        Dim emails As New List(Of ZenmeTroAPI.af.emailData)
        Dim counter As Integer = 0
        Dim badEmails As New List(Of ZenmeTroAPI.af.emailData)
        ' badEmails2 collects rejected emails for uploadEmails and is replaced with a new instance
        ' after each batch attempt, whether or not the upload succeeded.
        Dim badEmails2 As New ZenmeTroAPI.af.badEmails

        Dim tempEmailData As New temp_email_data

        Dim helloColumn As Outlook.Column = Nothing

        Dim emailStatusKeys As New Dictionary(Of String, String)()

        Try

            ' Sets the shared busy flag atomically. Only RunWorkerCompleted sets it back to 0, so
            ' it stays 1 for the whole run, uploads included.
            Interlocked.Exchange(BackgroundWorkerIsBusy, 1)
            ' Lowest priority lets the scan give way to the other threads of the process while it
            ' walks a possibly large table.
            Thread.CurrentThread.Priority = ThreadPriority.Lowest

            createLogEntry(Zenbetra.Common.Logging.LogEntryType.Information, "thread", CStr(Thread.CurrentThread.ManagedThreadId))

            ' Leaving only the EntryID column keeps each GetNextRow small. The loop reads only
            ' Item("EntryID"), so removing this column would make every row fail.
            MyTable.Columns.RemoveAll()

            helloColumn = MyTable.Columns.Add("EntryID")

            createLogEntry(Zenbetra.Common.Logging.LogEntryType.Information, "MyTable.GetRowCount", CStr(MyTable.GetRowCount))

            session = Zenbetra.MAPI.MAPIManager.RdoSession
            createLogEntry(LogEntryType.Information, "account type:", CStr(Module1.accountType))
            ' With SYNC_NO_GET_STORE set, store stays Nothing, which for accountType 1 skips the
            ' whole scan through the check below.
            If Not DebuggingFlags.SYNC_NO_GET_STORE Then
                Syncing.getStore(session, store)
            Else
                createLogEntry(LogEntryType.Information, "DebuggingFlags.SYNC_NO_GET_STORE", CStr(Module1.DebuggingFlags.SYNC_NO_GET_STORE))
            End If
            ' The scan runs for any account type except accountType 1 without a store, because
            ' type 1 messages are opened through store.GetMessageFromID.
            If Not (accountType = 1 And IsNothing(store)) Then
                createLogEntry(LogEntryType.Information, "Skip Polling Setting Enabled", CStr(Settings.SkipPollerForUploads))
                ' Handles one row per iteration until EndOfTable. A failure on a single row is
                ' logged by the inner Catch and the loop moves on to the next row.
                While Not (MyTable.EndOfTable)
                    tempEmailData = New temp_email_data
                    ' DenyUpload is the per-row default. If process_email_data is skipped by
                    ' SYNC_NO_PROCESS_DATA, the status step below still runs with DenyUpload and
                    ' stores a Resolved status on the message.
                    Dim uploadStatus As MailUploadStatus = MailUploadStatus.DenyUpload
                    Try
                        counter += 1

                        outookRow = MyTable.GetNextRow

                        If Not DebuggingFlags.SYNC_NO_RETRIEVE_ITEM Then
                            If accountType = 1 Then
                                rdomsg = store.GetMessageFromID(outookRow.Item("EntryID"))
                            Else
                                rdomsg = session.GetMessageFromID(outookRow.Item("EntryID"))
                            End If
                        Else
                            createLogEntry(LogEntryType.Information, "DebuggingFlags.SYNC_NO_RETRIEVE_ITEM", CStr(Module1.DebuggingFlags.SYNC_NO_RETRIEVE_ITEM))
                        End If

                        ' Throttles the scan: every 10th row sleeps cpu_short_wait, and every
                        ' 100th row also logs the remaining count, reports progress, sleeps half
                        ' of cpu_long_wait and forces a garbage collection. Row 100 hits both
                        ' branches, while row 110 hits only the short wait. With 2,500 rows, row
                        ' 100 logs "2400/2500".
                        If counter Mod 100 = 0 Then
                            createLogEntry(LogEntryType.Information, "row count", CStr(MyTable.GetRowCount - counter) + "/" + CStr(MyTable.GetRowCount))
                            ' The table scan passes DateTime.MinValue in the two date slots where
                            ' the MAPI scan passes its oldest and newest item dates.
                            Syncing.update_progress(ZenmeTro1, "search", -1, -1, MyTable.GetRowCount - counter, MyTable.GetRowCount, DateTime.MinValue, DateTime.MinValue)
                            Thread.Sleep(cpu_long_wait / 2)
                            GC.Collect()
                        End If
                        If counter Mod 10 = 0 Then
                            Thread.Sleep(cpu_short_wait)
                        End If

                        If Not DebuggingFlags.SYNC_NO_EXTRACT_DATA Then
                            tempEmailData = Syncing.extract_data(rdomsg, False)
                        Else
                            createLogEntry(LogEntryType.Information, "DebuggingFlags.SYNC_NO_EXTRACT_DATA", CStr(Module1.DebuggingFlags.SYNC_NO_EXTRACT_DATA))
                        End If

                        If Not DebuggingFlags.SYNC_NO_PROCESS_DATA Then
                            uploadStatus = process_email_data(tempEmailData, emails, badEmails2, Nothing, False)
                        Else
                            createLogEntry(LogEntryType.Information, "DebuggingFlags.SYNC_NO_PROCESS_DATA", CStr(Module1.DebuggingFlags.SYNC_NO_PROCESS_DATA))
                        End If

                        ' Status handling runs only with the inbound check on. Messages queued for
                        ' upload get a key for the status poller unless SkipPollerForUploads is
                        ' set. Messages refused for upload get a stored Resolved status, which
                        ' makes AddEmailStatusKey skip them on any later scan.
                        If Settings.HasInboundCheck AndAlso Not DebuggingFlags.NO_DEFENDER_CHECK Then
                            If uploadStatus = MailUploadStatus.AwaitingUpload Then
                                If Not Settings.SkipPollerForUploads Then
                                    AddEmailStatusKey(rdomsg, emailStatusKeys, tempEmailData.entryID, tempEmailData.email_unique_email_id)
                                End If
                            ElseIf uploadStatus = MailUploadStatus.DenyUpload Then
                                SetEmailResolvedStatus(rdomsg, tempEmailData.email_unique_email_id)
                            End If
                        End If

                        tempEmailData = New temp_email_data

                    Catch ex As Exception
                        createLogEntry(Zenbetra.Common.Logging.LogEntryType.Error, "looping emails", , ex)

                    Finally
                        ' This Finally runs whether the row succeeded or threw, so at most one
                        ' message and one row are held at a time. Setting both to Nothing stops
                        ' the outer Finally from releasing the same objects a second time.
                        If rdomsg IsNot Nothing Then
                            Runtime.InteropServices.Marshal.ReleaseComObject(rdomsg)
                            rdomsg = Nothing
                        End If
                        If outookRow IsNot Nothing Then
                            Runtime.InteropServices.Marshal.ReleaseComObject(outookRow)
                            outookRow = Nothing
                        End If
                    End Try

                    ' CanSync turning False is converted into a cancellation request. The
                    ' WorkerSupportsCancellation check is needed because CancelAsync throws
                    ' InvalidOperationException otherwise.
                    If CanSync = False And SyncEmailsBackgroundWorker.WorkerSupportsCancellation = True Then
                        SyncEmailsBackgroundWorker.CancelAsync()
                    End If

                    ' Cancel the asynchronous operation.
                    If SyncEmailsBackgroundWorker.CancellationPending Then

                        ' Exit While leaves the loop but not the method, so the emails gathered so
                        ' far are still sorted and uploaded after the loop. e.Cancel makes
                        ' RunWorkerCompleted take its cancelled branch.
                        e.Cancel = True
                        e.Result = String.Empty
                        SyncEmailsBackgroundWorker.ReportProgress(100, "Cancelled.")
                        Exit While
                    End If

                    ' A batch is uploaded as soon as emails reaches uploadLimit; with a limit of
                    ' 50, the upload happens on the row that adds the 50th email. Status keys are
                    ' queued only after a successful upload, so after a failed batch they stay in
                    ' emailStatusKeys and go out with a later successful one. A failed upload
                    ' marks the run cancelled, but the loop keeps scanning.
                    If emails.Count >= uploadLimit Then
                        createLogEntry(Zenbetra.Common.Logging.LogEntryType.Information, "emails to upload in loop", CStr(emails.Count))
                        Call sortEmails(emails)
                        If Not Syncing.uploadEmails(emails, badEmails2, ZenmeTro1, "search", False) Then

                            e.Cancel = True
                            e.Result = String.Empty
                        Else
                            If Settings.HasInboundCheck AndAlso Not DebuggingFlags.NO_DEFENDER_CHECK Then
                                AddinModule.TEmailStatusPoller.AddRangeToQueue(emailStatusKeys)
                                emailStatusKeys.Clear()
                            End If
                        End If
                        ' flush it
                        badEmails2 = New ZenmeTroAPI.af.badEmails
                    End If
                End While

                ' The final upload covers the last partial batch, and it also runs after a
                ' cancellation that left the loop early.
                createLogEntry(LogEntryType.Information, "emails to upload", CStr(emails.Count))
                Call sortEmails(emails)

                If Not Syncing.uploadEmails(emails, badEmails2, ZenmeTro1, "search", False) Then
                    e.Cancel = True
                    e.Result = String.Empty
                Else
                    If Settings.HasInboundCheck AndAlso Not DebuggingFlags.NO_DEFENDER_CHECK Then
                        AddinModule.TEmailStatusPoller.AddRangeToQueue(emailStatusKeys)
                        emailStatusKeys.Clear()
                    End If
                End If
            Else
                createLogEntry(LogEntryType.Error, "account type 3 & no IMAP store")
            End If

            ' A cancellation requested during the final upload is still reported to
            ' RunWorkerCompleted as cancelled.
            If SyncEmailsBackgroundWorker.CancellationPending = True Then
                e.Cancel = True
                e.Result = String.Empty
                SyncEmailsBackgroundWorker.ReportProgress(100, "Cancelled.")
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "getting email data", , ex)
        Finally
            ' MyTable is released and set to Nothing even on success, so a new table must be built
            ' before this worker is started again.
            If MyTable IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(MyTable)
                MyTable = Nothing
            End If

            If rdomsg IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(rdomsg)
                rdomsg = Nothing
            End If
            If store IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(store)
                store = Nothing
            End If
            ZenmeTro1 = Nothing
            If helloColumn IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(helloColumn)
                helloColumn = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' An error or cancellation sets getLastSyncTracker and clears manualSyncFlag and
    ''' moreToSyncFlag; success clears getLastSyncTracker. Clearing moreToSyncFlag on failure means
    ''' the timer below falls back to the normal interval instead of retrying after 1 second.
    ''' </summary>
    Private Sub SyncEmailsBackgroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles SyncEmailsBackgroundWorker.RunWorkerCompleted


        Try
            createLogEntry(LogEntryType.Information, "start")
            If e.Error IsNot Nothing Then
                createLogEntry(LogEntryType.Information, "Error syncing emails", e.Error.Message)
                getLastSyncTracker = True
                If manualSyncFlag Then manualSyncFlag = False
                moreToSyncFlag = False
            ElseIf e.Cancelled Then
                createLogEntry(LogEntryType.Information, "Cancelled syncing emails")
                getLastSyncTracker = True
                If manualSyncFlag Then manualSyncFlag = False
                moreToSyncFlag = False
            Else
                If manualSyncFlag Then
                    manualSyncFlag = False
                End If
                getLastSyncTracker = False
                createLogEntry(LogEntryType.Information, "Sync completed succesfully")

            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", , ex)
        Finally
            Try
                ' This Finally releases syncInProcess and the busy flag and rearms the email timer
                ' even if the branch above threw.
                syncInProcess = False
                Interlocked.Exchange(BackgroundWorkerIsBusy, 0)

                If syncEmailsTimer IsNot Nothing Then
                    ' The next run is 1 second away while moreToSyncFlag is set. Otherwise it
                    ' waits emailSyncInterval milliseconds, cut to whole seconds by Fix: 300000
                    ' gives 300 s, and 1500 gives 1 s.
                    If moreToSyncFlag Then
                        createLogEntry(LogEntryType.Information, "more to sync flag", CStr(moreToSyncFlag))
                        syncEmailsTimer.Interval = New TimeSpan(0, 0, 1)
                    Else
                        createLogEntry(LogEntryType.Information, "more to sync flag", CStr(moreToSyncFlag))
                        syncEmailsTimer.Interval = New TimeSpan(0, 0, CInt(Fix(emailSyncInterval / 1000)))
                    End If
                    syncEmailsTimer.Start()

                End If
            Catch ex As Exception
                createLogEntry(LogEntryType.Error, "general error", , ex)
            End Try

        End Try

    End Sub
    ''' <summary>
    ''' Fetches the rules database for the current user and caches it. The request carries the last
    ''' good serialised database. A reply with synccode 0 replaces RulesDatabaseSerialised and
    ''' RulesDatabase and recomputes ruleSyncInterval. Any failure leaves syncSuccess False and
    ''' falls back to the cached JSON, so e.Result holds fresh rules, cached rules, or an empty
    ''' string when UserName is empty. syncSuccess and ruleSyncInterval are module state that
    ''' RunWorkerCompleted reads.
    ''' </summary>
    Private Sub SyncRulesBackgroundWorker_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles SyncRulesBackgroundWorker.DoWork
        'thread the rule sync
        Dim output As String = String.Empty
        Dim syncData As New ZenmeTroAPI.af.API_RuleSyncOutputUser

        Try
            createLogEntry(LogEntryType.Information, "thread", CStr(Thread.CurrentThread.ManagedThreadId()))
            createLogEntry(LogEntryType.Information, "ruleSyncTimer.IsEnabled", CStr(ruleSyncTimer.IsEnabled))
            ' Stopping the timer keeps it from firing while this sync runs. RunWorkerCompleted
            ' restarts it in its Finally with the new interval.
            ruleSyncTimer.Stop()

            Dim updateRules As New ZenmeTroAPI.af
            Dim emailCount As Integer = 100
            Dim RDBR As String = String.Empty


            ' syncSuccess starts True, so a run with an empty UserName counts as successful with
            ' an empty result.
            syncSuccess = True

            If UserName <> String.Empty Then
                'Check we have a file to read
                Try
                    ' Only the first line is read. A missing file keeps the default of 100. A line
                    ' that CInt cannot convert throws, is logged, and also leaves 100.
                    If File.Exists(EmailCountFilePath) Then
                        Using countReader As StreamReader = My.Computer.FileSystem.OpenTextFileReader(EmailCountFilePath)
                            With countReader
                                emailCount = CInt(.ReadLine)
                                .Close()
                            End With
                        End Using
                    End If
                Catch ex As Exception
                    createLogEntry(LogEntryType.Error, "Error trying to read email count", , ex)
                End Try
                'we want to read the rule database & deserialise
                Try
                    ' The cached JSON is sent with the request. If reading it throws, an empty
                    ' string is sent instead.
                    RDBR = RulesDatabaseSerialised
                Catch ex As Exception
                    createLogEntry(LogEntryType.Error, "Error trying to read rules", , ex)
                    RDBR = String.Empty
                End Try
                'then we get the updates
                Try
                    createLogEntry(LogEntryType.Information, "getting rule updates")
                    'here we want to get the rule updates

                    output = updateRules.update_rules(versionID, UserName, CR_Token, RDBR, computer_name)
                Catch webExError As WebException
                    ' Timeouts are logged separately from other web failures. In both cases output
                    ' becomes empty, so the parse step is skipped and the cached rules are used
                    ' below.
                    If webExError.Status = WebExceptionStatus.Timeout Then
                        createLogEntry(LogEntryType.Error, "Connection timed out trying to retrieve data from cloud", , webExError)
                    Else
                        createLogEntry(LogEntryType.Error, "Webex error trying to retrieve update from cloud", , webExError)
                    End If
                    output = String.Empty 'Not Nothing
                    syncSuccess = False

                Catch ex As Exception
                    output = String.Empty 'Not Nothing
                    createLogEntry(LogEntryType.Error, "Error trying to retrieve update from cloud", , ex)
                    syncSuccess = False
                End Try
                createLogEntry(LogEntryType.Status, "Retrieved Rules", output)
                If Not (output = String.Empty) Then

                    Try
                        ' A reply that is the JSON literal null deserialises to Nothing. Reading
                        ' synccode then throws, and the generic Catch marks the sync as failed.
                        syncData = JsonConvert.DeserializeObject(Of ZenmeTroAPI.af.API_RuleSyncOutputUser)(output)

                        ' synccode 0 is success, 1 is a rejected token, and any other value is
                        ' logged with its code. Only code 0 overwrites the cached database.
                        If syncData.synccode = 0 Then 'ie its a success
                            RulesDatabaseSerialised = output
                            RulesDatabase = syncData
                            ' sync_period is multiplied by 60000, minutes to milliseconds: a
                            ' period of 30 gives 1,800,000 ms, and ruleSyncIntervalMin wins if it
                            ' is larger.
                            ruleSyncInterval = Max(RulesDatabase.sync_period * 60000, ruleSyncIntervalMin)

                            createLogEntry(LogEntryType.Information, "Sent sync success")
                        ElseIf syncData.synccode = 1 Then
                            'error wrong token
                            syncSuccess = False
                            createLogEntry(LogEntryType.Warning, "Error wrong API token on sync success")
                        Else 'error success
                            syncSuccess = False
                            createLogEntry(LogEntryType.Warning, "Sync success", CStr(syncData.synccode))
                        End If
                    Catch webexError As WebException

                        If webexError.Status = WebExceptionStatus.Timeout Then
                            createLogEntry(LogEntryType.Error, "Connection timed out successful update", , webexError)
                        Else
                            createLogEntry(LogEntryType.Error, "Webex error trying successful update", , webexError)
                        End If

                        'Here we don't want to reset RulesDatabaseSerialised
                        output = String.Empty 'Not Nothing
                        syncSuccess = False
                    Catch ex As Exception
                        syncSuccess = False
                        createLogEntry(LogEntryType.Error, "Converting rule database error", , ex)

                    End Try
                End If

                createLogEntry(LogEntryType.Information, "succ sync")
                'if we failed the last sync we use the stored database
                If syncSuccess = False Then
                    Try
                        ' On failure the result is replaced by the cached JSON, and the interval
                        ' is recomputed from the cached RulesDatabase. If nothing has been cached
                        ' yet, reading sync_period throws, which is logged and leaves
                        ' ruleSyncInterval unchanged.
                        output = RulesDatabaseSerialised
                        ruleSyncInterval = Max(RulesDatabase.sync_period * 60000, ruleSyncIntervalMin)
                    Catch ex As Exception
                        createLogEntry(LogEntryType.Error, "Error reading database from file / setting sync * sig values", , ex)

                    End Try

                End If
                'check the time is greator for sync interval
                Try
                    ' This clamp keeps the interval at or above ruleSyncIntervalMin whichever path
                    ' set it.
                    If ruleSyncInterval < ruleSyncIntervalMin Then
                        ruleSyncInterval = ruleSyncIntervalMin
                    End If

                Catch ex As Exception
                    ' 900000 ms is 15 minutes.
                    ruleSyncInterval = 900000
                    createLogEntry(LogEntryType.Error, "Error setting new interval", , ex)

                End Try

            End If

            'end check we have username string
            createLogEntry(LogEntryType.Information, "ruleSyncInterval", CStr(ruleSyncInterval))
            ' e.Result reaches RunWorkerCompleted only when DoWork does not throw. The completion
            ' handler in this module does not read it.
            e.Result = output

            syncData = Nothing
            output = Nothing
            updateRules = Nothing
            createLogEntry(LogEntryType.Information, "background process finished")
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", , ex)
        End Try


    End Sub
    Private Sub SyncRulesBackgroundWorker_ProgressChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles SyncRulesBackgroundWorker.ProgressChanged

    End Sub
    ''' <summary>
    ''' Reports the outcome of a manual rule sync and rearms the rule timer. The message box appears
    ''' only if manualSyncFlagRB is still set after the first branch. The error and cancelled
    ''' branches clear that flag, so a manual sync that failed or was cancelled shows no box. The
    ''' text combines syncSuccess with LDAPsync and LDAPsyncSuccess: syncSuccess False with a
    ''' successful LDAP sync gives "Rule sync failed, LDAP sync successful".
    ''' </summary>
    Private Sub SyncRulesBackgroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles SyncRulesBackgroundWorker.RunWorkerCompleted

        Dim result As String = String.Empty

        Try
            createLogEntry(LogEntryType.Information, "ruleSyncTimer.IsEnabled", CStr(ruleSyncTimer.IsEnabled))
            If Not (e.Error Is Nothing) Then
                createLogEntry(LogEntryType.Warning, "Error syncing emails", (e.Error.Message))
                If manualSyncFlagRB Then manualSyncFlagRB = False
            ElseIf e.Cancelled = True Then
                If manualSyncFlagRB Then manualSyncFlagRB = False
                createLogEntry(LogEntryType.Information, "Cancelled syncing emails")
            Else
                'e.Result is completed sync

                createLogEntry(LogEntryType.Information, "Sync completed succesfully")

            End If
            If manualSyncFlagRB Then
                Try
                    If syncSuccess Then
                        If LDAPsync Then

                            If LDAPsyncSuccess Then
                                ZenbetraMessageBox("Rule & LDAP sync successful", MsgBoxStyle.OkOnly, "Zenbetra")
                            Else
                                ZenbetraMessageBox("Rule sync successful, LDAP sync failed", MsgBoxStyle.OkOnly, "Zenbetra")
                            End If
                        Else
                            ZenbetraMessageBox("Rule sync successful", MsgBoxStyle.OkOnly, "Zenbetra")
                        End If
                    Else
                        If LDAPsync Then
                            If LDAPsyncSuccess Then
                                ZenbetraMessageBox("Rule sync failed, LDAP sync successful", MsgBoxStyle.OkOnly, "Zenbetra")
                            Else
                                ZenbetraMessageBox("Rule & LDAP sync failed", MsgBoxStyle.OkOnly, "Zenbetra")
                            End If
                        Else
                            ZenbetraMessageBox("Sync failed", MsgBoxStyle.OkOnly, "Zenbetra")
                        End If


                    End If

                    manualSyncFlagRB = False
                Catch ex As Exception
                    manualSyncFlagRB = False

                End Try
            End If


            ' need to convert to an output
            ruleSyncTimer.Interval = New TimeSpan(0, 0, CInt(Fix(ruleSyncInterval / 1000)))

        Catch ex As Exception
            ' This is the same 15-minute fallback that DoWork uses when setting the interval
            ' fails.
            ruleSyncInterval = 900000
            createLogEntry(LogEntryType.Error, "general error", , ex)

            'If we have an error ruleSyncTimer.Interval is never reset 
        Finally
            Try
                ' The Finally clears both flags and restarts the timer whatever happened above, so
                ' a failed sync still schedules the next one.
                manualSyncFlagRB = False
                syncRulesInProcess = False
                If Not (ruleSyncTimer Is Nothing) Then
                    ruleSyncTimer.Start()
                    createLogEntry(LogEntryType.Information, "Finished rule sync", "ruleSyncTimer.IsEnabled: " & CStr(ruleSyncTimer.IsEnabled) & "; Interval: " & ruleSyncTimer.Interval.ToString)
                End If
            Catch ex As Exception
                createLogEntry(LogEntryType.Error, "general error", , ex)

            End Try

        End Try

    End Sub
    ''' <summary>
    ''' Runs updateProcess on the worker thread. Any exception it throws is logged here, so
    ''' RunWorkerCompleted sees no error and takes its success branch.
    ''' </summary>
    Private Sub CheckUpdatesBackgroundWorker_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles CheckUpdatesBackgroundWorker.DoWork

        Try
            createLogEntry(LogEntryType.Information, "thread", CStr(Thread.CurrentThread.ManagedThreadId))
            updateProcess()


        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", , ex)

        End Try
    End Sub
    Private Sub CheckUpdatesBackgroundWorker_ProgressChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles CheckUpdatesBackgroundWorker.ProgressChanged
    End Sub
    ''' <summary>
    ''' On success this arms the periodic jobs: the cleanup timer with Settings.CleanUpInterval, the
    ''' rule timer at 5 seconds, and the email timer at 10 seconds. On the first success of the
    ''' session it also loads the account details and checks whether Outlook last closed safely. An
    ''' error or cancellation starts none of these timers.
    ''' </summary>
    Private Sub CheckUpdatesBackgroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles CheckUpdatesBackgroundWorker.RunWorkerCompleted
        Try
            If Not (e.Error Is Nothing) Then
                createLogEntry(LogEntryType.Warning, "Error syncing emails", (e.Error.Message))
            ElseIf e.Cancelled = True Then
                createLogEntry(LogEntryType.Warning, "Cancelled syncing emails")
            Else
                createLogEntry(LogEntryType.Information, "Sync completed succesfully")

                ' CleanUpInterval / 1000 is a Double converted to Integer by rounding half to
                ' even, not by Fix as elsewhere: 1500 ms gives 2 s, and 2500 ms also gives 2 s.
                cleanupTimer.Interval = New TimeSpan(0, 0, Settings.CleanUpInterval / 1000)
                cleanupTimer.Stop()
                cleanupTimer.Start()
                'now start it again            

                ruleSyncTimer.Interval = New TimeSpan(0, 0, 5)
                ' The 5-second first interval makes the first rule sync follow soon after startup.
                ' Its completion then sets the timer to the computed ruleSyncInterval.
                ruleSyncTimer.IsEnabled = True
                ruleSyncTimer.Stop()
                ruleSyncTimer.Start()

                ' startUpDone guards the once-per-session steps. It is set True just below even
                ' when an unsafe close is found, and only the Catch here sets it back to False.
                If Not startUpDone Then
                    'Only do this when starting up the sync
                    If Not DebuggingFlags.NO_USER_ACCOUNT_DETAILS Then get_user_account_details()
                    ' If OutlookSafeClosed is set, it is reset for this session; if it is not set,
                    ' the previous session is logged as not having closed safely.
                    If DebuggingFlags.OutlookSafeClosed Then
                        DebuggingFlags.ResetSafeCloseFlag()
                        DebuggingFlags = DebuggingFlags
                    Else
                        createLogEntry(LogEntryType.Error, "Last outlook session did not close safely.")
                    End If
                End If
                startUpDone = True
                ' InitializeDaemons is sent only after startUpDone is True and the cleanup and
                ' rule timers are running.
                AddinModule.CurrentInstance.SendMessage(AddinModuleMessages.InitializeDaemons)


                ' The first email sync comes 10 seconds later. After that, the email
                ' RunWorkerCompleted handlers choose between 1 second and emailSyncInterval.
                syncEmailsTimer.Interval = New TimeSpan(0, 0, 10)
                syncEmailsTimer.IsEnabled = True
                syncEmailsTimer.Start()
                createLogEntry(LogEntryType.Information, "syncEmailsTimer.IsEnabled", CStr(syncEmailsTimer.IsEnabled))

                process_auto_logs()

            End If
            createLogEntry(LogEntryType.Status, "Done")

        Catch ex As Exception
            'log file deletion should be part of fail safe sync
            Try
                ' Any failure while arming the timers resets startUpDone, so the next successful
                ' update check repeats the startup steps. Only the cleanup timer is restarted
                ' here.
                startUpDone = False

                If Not cleanupTimer Is Nothing Then

                    cleanupTimer.Interval = New TimeSpan(0, 0, Settings.CleanUpInterval / 1000)
                    cleanupTimer.Start()
                End If

                createLogEntry(LogEntryType.Error, "general error", , ex)
            Catch f As Exception
                createLogEntry(LogEntryType.Error, "general error", , f)

            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Finds changed mail through a MAPI table query and uploads it with the same pipeline as the
    ''' table scan. getLastSyncDataRedemption supplies the folder path and filter, which are also
    ''' kept in rdoMainTable_filter and rdoMainTable_path. MAPIManager.Run returns pairs of entry ID
    ''' and date. Each ID is opened in the primary store, processed, and uploaded in batches, and
    ''' after each successful upload the collected IDs are passed to RDOHelper.MarkItems under the
    ''' conditions below.
    ''' </summary>
    Private Sub MAPICheckEmailUpdateBackgroundWorker_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles MAPICheckEmailUpdateBackgroundWorker.DoWork

        Try


            createLogEntry(LogEntryType.Information, "thread", CStr(Thread.CurrentThread.ManagedThreadId))
            Dim ZenmeTro1 As New ZenmeTroAPI.af

            Dim emails As New List(Of ZenmeTroAPI.af.emailData)
            Dim mapikeys As New List(Of String)
            Dim counter As Integer = 0
            Dim arrayOfEmailRecords As New List(Of ZenmeTroAPI.af.emailData)
            Dim badEmails As New ZenmeTroAPI.af.badEmails
            Dim listOfIDs As New List(Of KeyValuePair(Of String, DateTime))

            Dim output As getLastSyncDataRedemptionOutput
            output.filter = String.Empty
            output.path = String.Empty

            ' This label is sent with each upload: a MapiTableMethod of "restriction" gives
            ' "mapitable_restriction".
            Dim sync_method_used_Name As String = $"{"mapitable"}_{Settings.MapiTableMethod}"

            ' zenmeTroDefaults maps entry ID to email ID for the status poller. AddEmailStatusKey
            ' fills it just as it fills emailStatusKeys in the table scan.
            Dim zenmeTroDefaults = New Dictionary(Of String, String)
            If CanSync Then
                createLogEntry(LogEntryType.Information, "Start MAPI Table syncing")
                Try
                    output = getLastSyncDataRedemption(SyncMethod.MAPI)

                    rdoMainTable_filter = output.filter
                    rdoMainTable_path = output.path

                    createLogEntry(LogEntryType.Information, "converting output")
                    ' The query runs when a folder path was found. For the restriction method it
                    ' also runs when a previous sync time exists without a path. Otherwise the run
                    ' is cancelled below.
                    If output.path <> String.Empty OrElse (Settings.MapiTableMethod = "restriction" And lastEmailSyncTime <> DateTime.MinValue) Then

                        createLogEntry(LogEntryType.Information, "before MAPI Table Search", Settings.MapiTableMethod)
                        createLogEntry(LogEntryType.Information, "UseNewUploadQueuing", CStr(Settings.UseNewUploadQueuing))

                        createLogEntry(LogEntryType.Information, "CanSync", CStr(CanSync))


                        Dim session = Zenbetra.MAPI.MAPIManager.RdoSession
                        ' The filter is inserted verbatim as the WHERE clause. The query orders by
                        ' last modification, newest first, but the result is re-sorted by date
                        ' below.
                        Dim mySqlQuery As String = "SELECT EntryID, SentOn, ReceivedTime from FOLDER where " & output.filter & " order by LastModificationTime desc"
                        Dim rootStoreId = Split(ICS.get_user_root_Store_FolderID(session), "--")(0)
                        ' With SYNC_NO_MAPI_RUN the ID list is empty, which sends the run down the
                        ' no-emails branch.
                        If DebuggingFlags.SYNC_NO_MAPI_RUN Then
                            listOfIDs = New List(Of KeyValuePair(Of String, DateTime))
                        Else
                            ' If the query throws, PrimaryStoreID is cleared (unless
                            ' SYNC_NO_GET_STORE is set) and the query is tried once more. A second
                            ' failure escapes to the Catch that resets the sync state. Both calls
                            ' pass a date one year before Settings.OnboardingStartDate.
                            Try
                                listOfIDs = Zenbetra.MAPI.MAPIManager.Run(AddinModule.PrimaryStoreID, ignore_folders, Settings.BlackLists.folders, Settings.OnboardingStartDate.AddYears(-1), Settings.MapiTableMethod, mySqlQuery, True, Settings.SyncCount, connection_type)
                            Catch ex As Exception
                                createLogEntry(LogEntryType.Error, "Can't retrieve item, updating storeID", , ex)
                                If Not DebuggingFlags.SYNC_NO_GET_STORE Then
                                    AddinModule.PrimaryStoreID = String.Empty
                                Else
                                    createLogEntry(LogEntryType.Information, "DebuggingFlags.SYNC_NO_GET_STORE", CStr(Module1.DebuggingFlags.SYNC_NO_GET_STORE))
                                End If
                                listOfIDs = Zenbetra.MAPI.MAPIManager.Run(AddinModule.PrimaryStoreID, ignore_folders, Settings.BlackLists.folders, Settings.OnboardingStartDate.AddYears(-1), Settings.MapiTableMethod, mySqlQuery, True, Settings.SyncCount, connection_type)
                            End Try
                            createLogEntry(LogEntryType.Information, "after MAPIManager.Run")
                        End If

                        ' Sorting by the paired date puts the oldest item first. The loop then
                        ' processes mail oldest to newest, and listOfIDs(0) and the last entry
                        ' give the date range for progress reports.
                        listOfIDs.Sort(Function(kv1, kv2) kv1.Value.CompareTo(kv2.Value))

                        createLogEntry(LogEntryType.Information, "after MAPI Table Search")
                        If manualSyncFlag Then ZenbetraNotificationIcon.Instance.Notify("Zenbetra", "Starting Sync", 3000)
                        createLogEntry(LogEntryType.Information, "listOfIDs.Count", CStr(listOfIDs.Count))
                        If listOfIDs.Count > 0 Then
                            createLogEntry(LogEntryType.Information, "Skip Polling Setting Enabled", CStr(Settings.SkipPollerForUploads))

                            ' Under the restriction/mapitable condition, mapikeys collects every
                            ' visited ID, whether or not that item was queued for upload.
                            ' MarkItems receives all of them after the next successful upload.
                            For Each entryId In listOfIDs
                                If Settings.MapiTableMethod = "restriction" AndAlso Syncing.sync_method_used = "mapitable" Then
                                    mapikeys.Add(entryId.Key)
                                End If
                                Dim tempEmailData As New temp_email_data
                                Dim rdoMAILITEM As RDOMail = Nothing
                                Dim uploadStatus As MailUploadStatus = MailUploadStatus.DenyUpload
                                Try
                                    counter = counter + 1
                                    ' Throttles as the table scan does: a short sleep every 10
                                    ' items, and every 100 items a progress report with the oldest
                                    ' and newest dates, a sleep of half of cpu_long_wait, and a
                                    ' forced collection.
                                    If counter Mod 100 = 0 Then
                                        createLogEntry(LogEntryType.Information, "row count", CStr(listOfIDs.Count - counter) + "/" + CStr(listOfIDs.Count))
                                        Syncing.update_progress(ZenmeTro1, Settings.MapiTableMethod, -1, -1, listOfIDs.Count - counter, listOfIDs.Count, listOfIDs(0).Value, listOfIDs(listOfIDs.Count - 1).Value)
                                        Thread.Sleep(cpu_long_wait / 2)
                                        GC.Collect()
                                    End If

                                    If counter Mod 10 = 0 Then
                                        Thread.Sleep(cpu_short_wait)
                                    End If

                                    If Not DebuggingFlags.SYNC_NO_RETRIEVE_ITEM Then
                                        ' Opens the message by entry ID within
                                        ' AddinModule.PrimaryStoreID. The item is released in
                                        ' Finally at the end of each iteration.
                                        rdoMAILITEM = session.GetMessageFromID(entryId.Key, AddinModule.PrimaryStoreID)
                                    Else
                                        createLogEntry(LogEntryType.Information, "DebuggingFlags.SYNC_NO_RETRIEVE_ITEM", CStr(Module1.DebuggingFlags.SYNC_NO_RETRIEVE_ITEM))
                                    End If

                                    If Not DebuggingFlags.SYNC_NO_EXTRACT_DATA Then
                                        tempEmailData = Syncing.extract_data(rdoMAILITEM, False)
                                    Else
                                        createLogEntry(LogEntryType.Information, "DebuggingFlags.SYNC_NO_EXTRACT_DATA", CStr(Module1.DebuggingFlags.SYNC_NO_EXTRACT_DATA))
                                    End If

                                    If Not DebuggingFlags.SYNC_NO_PROCESS_DATA Then
                                        uploadStatus = Syncing.process_email_data(tempEmailData, emails, badEmails, DateTime.MinValue, False)
                                    Else
                                        createLogEntry(LogEntryType.Information, "DebuggingFlags.SYNC_NO_PROCESS_DATA", CStr(DebuggingFlags.SYNC_NO_PROCESS_DATA))
                                    End If

                                    If Settings.HasInboundCheck AndAlso Not DebuggingFlags.NO_DEFENDER_CHECK Then
                                        If uploadStatus = MailUploadStatus.AwaitingUpload Then
                                            If Not Settings.SkipPollerForUploads Then
                                                AddEmailStatusKey(rdoMAILITEM, zenmeTroDefaults, tempEmailData.entryID, tempEmailData.email_unique_email_id)
                                            End If
                                        ElseIf uploadStatus = MailUploadStatus.DenyUpload Then
                                            SetEmailResolvedStatus(rdoMAILITEM, tempEmailData.email_unique_email_id)
                                        End If
                                    End If

                                    tempEmailData = New temp_email_data

                                Catch ex As Exception
                                    createLogEntry(LogEntryType.Error, "looping emails", , ex)
                                Finally
                                    If rdoMAILITEM IsNot Nothing Then
                                        Runtime.InteropServices.Marshal.ReleaseComObject(rdoMAILITEM)
                                        rdoMAILITEM = Nothing
                                    End If
                                End Try


                                ' CanSync turning False is converted into a cancellation, guarded
                                ' because CancelAsync throws without cancellation support.
                                ' ReportProgress is guarded by WorkerReportsProgress because it
                                ' throws InvalidOperationException when progress reporting is off.
                                ' After Exit For, the items gathered so far are still uploaded and
                                ' marked below.
                                If CanSync = False And MAPICheckEmailUpdateBackgroundWorker.WorkerSupportsCancellation = True Then
                                    MAPICheckEmailUpdateBackgroundWorker.CancelAsync()
                                End If

                                ' Cancel the asynchronous operation.
                                If MAPICheckEmailUpdateBackgroundWorker.CancellationPending Then

                                    e.Cancel = True
                                    e.Result = String.Empty
                                    If MAPICheckEmailUpdateBackgroundWorker.WorkerReportsProgress Then MAPICheckEmailUpdateBackgroundWorker.ReportProgress(100, "Cancelled.")
                                    Exit For
                                End If

                                ' A batch is uploaded at uploadLimit. A failed upload marks the
                                ' run cancelled and skips marking and status queuing, so mapikeys
                                ' and zenmeTroDefaults keep growing until a later upload succeeds.
                                If emails.Count >= uploadLimit Then
                                    createLogEntry(LogEntryType.Information, "emails to upload in loop", CStr(emails.Count))
                                    Call sortEmails(emails)
                                    If Not Syncing.uploadEmails(emails, badEmails, ZenmeTro1, sync_method_used_Name, False) Then
                                        e.Cancel = True
                                        e.Result = String.Empty
                                    Else
                                        If Not DebuggingFlags.SYNC_NO_MARK_ITEMS Then
                                            'Mark Items, remove mapikeys
                                            If Settings.MapiTableMethod = "restriction" AndAlso sync_method_used = "mapitable" OrElse Settings.UseNewUploadQueuing Then
                                                RDOHelper.MarkItems(mapikeys, Settings.SyncCount)
                                                mapikeys.Clear()
                                            End If
                                        Else
                                            createLogEntry(LogEntryType.Information, "DebuggingFlags.SYNC_NO_MARK_ITEMS", CStr(Module1.DebuggingFlags.SYNC_NO_MARK_ITEMS))
                                        End If
                                        If Settings.HasInboundCheck AndAlso Not DebuggingFlags.NO_DEFENDER_CHECK Then
                                            AddinModule.TEmailStatusPoller.AddRangeToQueue(zenmeTroDefaults)
                                            zenmeTroDefaults.Clear()
                                        End If
                                    End If
                                    ' flush it
                                    badEmails = New ZenmeTroAPI.af.badEmails
                                End If

                            Next 'each entry id
                            ' The final upload handles the remainder, with the same marking and
                            ' status-queuing rules as the batch case.
                            createLogEntry(LogEntryType.Information, "emails to upload", CStr(emails.Count))
                            Call sortEmails(emails)
                            If Not Syncing.uploadEmails(emails, badEmails, ZenmeTro1, sync_method_used_Name, False) Then
                                e.Cancel = True
                                e.Result = String.Empty

                            Else
                                If Not DebuggingFlags.SYNC_NO_MARK_ITEMS Then
                                    If Settings.MapiTableMethod = "restriction" AndAlso sync_method_used = "mapitable" OrElse Settings.UseNewUploadQueuing Then
                                        RDOHelper.MarkItems(mapikeys, Settings.SyncCount)
                                        mapikeys.Clear()
                                    End If
                                Else
                                    createLogEntry(LogEntryType.Information, "DebuggingFlags.SYNC_NO_MARK_ITEMS", CStr(Module1.DebuggingFlags.SYNC_NO_MARK_ITEMS))
                                End If
                                If Settings.HasInboundCheck AndAlso Not DebuggingFlags.NO_DEFENDER_CHECK Then
                                    AddinModule.TEmailStatusPoller.AddRangeToQueue(zenmeTroDefaults)
                                    zenmeTroDefaults.Clear()
                                End If
                            End If

                            If MAPICheckEmailUpdateBackgroundWorker.CancellationPending = True Then
                                e.Cancel = True
                                e.Result = String.Empty
                                If MAPICheckEmailUpdateBackgroundWorker.WorkerReportsProgress Then MAPICheckEmailUpdateBackgroundWorker.ReportProgress(100, "Cancelled.")
                            End If


                        Else

                            ' With no IDs, the uploader is still called with the empty list, and
                            ' the sync state is reset here. lastEmailSyncTime is cleared to
                            ' DateTime.MinValue unless moreToSyncFlag is set, and the email timer
                            ' is rearmed. RunWorkerCompleted then sets the interval again from
                            ' moreToSyncFlag.
                            createLogEntry(LogEntryType.Information, "No emails to upload")
                            If Not Syncing.uploadEmails(emails, badEmails, ZenmeTro1, sync_method_used_Name, False) Then
                                e.Cancel = True
                                e.Result = String.Empty
                            End If
                            If manualSyncFlag Then ZenbetraNotificationIcon.Instance.Notify("Zenbetra", "Unable to get folder path or filter for update", 3000)
                            syncInProcess = False
                            manualSyncFlag = False
                            getLastSyncTracker = True
                            If Not moreToSyncFlag Then
                                lastEmailSyncTime = DateTime.MinValue
                            End If
                            syncEmailsTimer.Interval = New TimeSpan(0, 0, CInt(Fix(emailSyncInterval / 1000)))
                            syncEmailsTimer.Start()
                        End If 'no. of emails to upload is greator > 0
                    Else
                        ' Cancelling here makes RunWorkerCompleted set getLastSyncTracker and
                        ' clear moreToSyncFlag.
                        createLogEntry(LogEntryType.Information, "Cancelling sync")
                        e.Cancel = True
                    End If

                Catch ex As Exception
                    ' moreToSyncFlag is cleared just before it is tested, so this Catch always
                    ' clears lastEmailSyncTime. The exception is handled here, so unless e.Cancel
                    ' was already set, RunWorkerCompleted takes its success branch and sets
                    ' getLastSyncTracker back to False.
                    createLogEntry(LogEntryType.Error, "general error", , ex)

                    If manualSyncFlag Then
                        ZenbetraNotificationIcon.Instance.Notify("Zenbetra", "Error trying to Sync", 3000)
                    End If
                    syncInProcess = False
                    manualSyncFlag = False
                    moreToSyncFlag = False
                    getLastSyncTracker = True
                    If Not moreToSyncFlag Then
                        lastEmailSyncTime = DateTime.MinValue
                    End If
                    syncEmailsTimer.Interval = New TimeSpan(0, 0, CInt(Fix(emailSyncInterval / 1000)))
                    syncEmailsTimer.Start()

                End Try

            End If


        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", , ex)
        End Try
    End Sub
    Private Sub MAPICheckEmailUpdateBackgroundWorker_ProgressChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles MAPICheckEmailUpdateBackgroundWorker.ProgressChanged

    End Sub
    ''' <summary>
    ''' Handles the outcome the same way as the table scan's completion: failures set
    ''' getLastSyncTracker and clear moreToSyncFlag, and success clears getLastSyncTracker.
    ''' </summary>
    Private Sub MAPICheckEmailUpdateBackgroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles MAPICheckEmailUpdateBackgroundWorker.RunWorkerCompleted
        Try
            createLogEntry(LogEntryType.Information, "start")
            If Not (e.Error Is Nothing) Then
                createLogEntry(LogEntryType.Information, "Error syncing emails", (e.Error.Message))

                getLastSyncTracker = True
                If manualSyncFlag Then
                    manualSyncFlag = False
                End If
                moreToSyncFlag = False
            ElseIf e.Cancelled = True Then
                createLogEntry(LogEntryType.Information, "Cancelled syncing emails")

                getLastSyncTracker = True
                If manualSyncFlag Then
                    manualSyncFlag = False
                End If
                moreToSyncFlag = False
            Else
                If manualSyncFlag Then

                    manualSyncFlag = False
                End If
                getLastSyncTracker = False
                createLogEntry(LogEntryType.Information, "Sync completed succesfully")
            End If


        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", , ex)
        Finally
            Try
                syncInProcess = False
                ' The busy flag is freed here, matching the table scan, so both scans share one
                ' busy indicator.
                Interlocked.Exchange(BackgroundWorkerIsBusy, 0)
                'since we are using a timer. 
                If syncEmailsTimer IsNot Nothing Then
                    If moreToSyncFlag Then
                        createLogEntry(LogEntryType.Information, "more to sync flag", CStr(moreToSyncFlag))
                        syncEmailsTimer.Interval = New TimeSpan(0, 0, 1)
                    Else
                        createLogEntry(LogEntryType.Information, "more to sync flag", CStr(moreToSyncFlag))
                        syncEmailsTimer.Interval = New TimeSpan(0, 0, CInt(Fix(emailSyncInterval / 1000)))
                    End If
                    syncEmailsTimer.Start()

                End If
            Catch ex As Exception
                createLogEntry(LogEntryType.Error, "general error", , ex)
            End Try
        End Try

    End Sub
    ''' <summary>
    ''' Only looks up the last-sync path and filter; RunWorkerCompleted starts the search with that
    ''' result. When CanSync is False, e.Result stays Nothing. On cancellation it is replaced by an
    ''' output with an empty path and filter.
    ''' </summary>
    Private Sub CheckEmailUpdateBackgroundWorker_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles CheckEmailUpdateBackgroundWorker.DoWork


        Try


            createLogEntry(LogEntryType.Information, "thread", CStr(Thread.CurrentThread.ManagedThreadId))

            Dim output As getLastSyncDataRedemptionOutput

            output.filter = String.Empty
            output.path = String.Empty
            If CanSync Then
                e.Result = getLastSyncDataRedemption(SyncMethod.UNKNOWN)

            End If

            If CheckEmailUpdateBackgroundWorker.CancellationPending = True Then

                e.Cancel = True
                e.Result = output
                If CheckEmailUpdateBackgroundWorker.WorkerReportsProgress Then CheckEmailUpdateBackgroundWorker.ReportProgress(100, "Cancelled.")
            End If


        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", , ex)

        End Try
    End Sub
    Private Sub CheckEmailUpdateBackgroundWorker_ProgressChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles CheckEmailUpdateBackgroundWorker.ProgressChanged

    End Sub
    ''' <summary>
    ''' Starts doAdvancedSearch with the path and filter found by DoWork. When the path is empty or
    ''' this step throws, it resets the sync state and rearms the email timer itself. On the search
    ''' path this handler leaves syncInProcess set and the timer untouched.
    ''' </summary>
    Private Sub CheckEmailUpdateBackgroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles CheckEmailUpdateBackgroundWorker.RunWorkerCompleted

        Try
            If Not (e.Error Is Nothing) Then

                createLogEntry(LogEntryType.Warning, "Error syncing emails", (e.Error.Message))

            ElseIf e.Cancelled = True Then
                createLogEntry(LogEntryType.Information, "Cancelled syncing emails")

            Else
                'e.Result is completed sync
                If CanSync Then
                    createLogEntry(LogEntryType.Information, "Sync completed succesfully")
                    Try
                        createLogEntry(LogEntryType.Information, "converting output")
                        ' If DoWork left e.Result as Nothing, CType yields a default value whose
                        ' path is Nothing. VB string comparison treats Nothing as equal to
                        ' String.Empty, so the blank-path branch runs.
                        Dim output = CType(e.Result, getLastSyncDataRedemptionOutput)
                        If output.path <> String.Empty Then
                            createLogEntry(LogEntryType.Information, "before doAdvancedSearch")
                            doAdvancedSearch(output.path, output.filter)

                            createLogEntry(LogEntryType.Information, "after doAdvancedSearch")
                            If manualSyncFlag Then ZenbetraNotificationIcon.Instance.Notify("Zenbetra", "Starting Sync", 3000)

                        Else
                            createLogEntry(LogEntryType.Information, "output path is blank")
                            If manualSyncFlag Then ZenbetraNotificationIcon.Instance.Notify("Zenbetra", "Unable to get folder path or filter for update", 3000)

                            syncInProcess = False
                            manualSyncFlag = False
                            getLastSyncTracker = True
                            If Not moreToSyncFlag Then
                                lastEmailSyncTime = DateTime.MinValue
                            End If
                            syncEmailsTimer.Interval = New TimeSpan(0, 0, CInt(Fix(emailSyncInterval / 1000)))
                            syncEmailsTimer.Start()
                        End If

                    Catch ex As Exception
                        If manualSyncFlag Then
                            ZenbetraNotificationIcon.Instance.Notify("Zenbetra", "Error trying to Sync", 3000)
                        End If
                        syncInProcess = False
                        manualSyncFlag = False
                        moreToSyncFlag = False
                        getLastSyncTracker = True
                        ' moreToSyncFlag was just cleared, so lastEmailSyncTime is always cleared
                        ' in this Catch.
                        If Not moreToSyncFlag Then
                            lastEmailSyncTime = DateTime.MinValue
                        End If
                        syncEmailsTimer.Interval = New TimeSpan(0, 0, CInt(Fix(emailSyncInterval / 1000)))
                        syncEmailsTimer.Start()
                    End Try

                End If
                createLogEntry(LogEntryType.Status, "Finished calling Advanced Search")

            End If

        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", , ex)

        End Try


    End Sub

    ''' <summary>
    ''' Adds entryId mapped to emailId to the poll dictionary unless the message already has a
    ''' stored status of Resolved; a message with no stored status is added. If either argument is
    ''' Nothing, nothing is added. A repeated entryId overwrites the earlier email ID. currentStatus
    ''' is typed Object, so .Status is resolved at run time.
    ''' </summary>
    Public Sub AddEmailStatusKey(ByVal mailItem As RDOMail, ByRef emailStatusKeys As Dictionary(Of String, String), ByVal entryId As String, ByVal emailId As String)
        Dim currentStatus As Object = Nothing

        If Not IsNothing(mailItem) AndAlso Not emailStatusKeys Is Nothing Then
            currentStatus = PersistenceFactory.Instance.GetPersistenceHelper(mailItem).GetTsEmailStatus(mailItem)
            ' Not applies to the whole comparison, because comparison operators bind tighter than
            ' Not in VB.
            If (currentStatus Is Nothing OrElse Not currentStatus.Status = Zenbetra.API.Model.Scribe.V1.Emails.Status.EmailStatusType.Resolved) Then
                emailStatusKeys(entryId) = emailId
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stores a Resolved status on the message, with no filter triggers and both timestamps set to
    ''' now. It goes through the same persistence helper that AddEmailStatusKey reads, and that
    ''' stored status keeps the message out of later poll dictionaries.
    ''' </summary>
    Public Sub SetEmailResolvedStatus(ByVal mailItem As RDOMail, ByVal emailId As String)
        Dim resolvedEmailStatus = New Zenbetra.API.Model.Scribe.V1.Emails.Status.EmailStatus()
        resolvedEmailStatus.Id = emailId
        resolvedEmailStatus.Status = Zenbetra.API.Model.Scribe.V1.Emails.Status.EmailStatusType.Resolved
        resolvedEmailStatus.FilterTriggers = New ObservableCollection(Of FilterTrigger)()
        resolvedEmailStatus.DateCreated = DateTimeOffset.Now
        resolvedEmailStatus.DateModified = DateTimeOffset.Now
        PersistenceFactory.Instance.GetPersistenceHelper(mailItem).AddTsEmailStatus(mailItem, resolvedEmailStatus)
    End Sub
#End Region

End Module
