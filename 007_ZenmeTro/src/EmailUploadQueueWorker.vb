' Runs a background loop that takes message entry IDs one at a time from a file-backed queue,
' loads each message through the Redemption RDO session, and uploads the resulting data in
' batches. Run waits for internet access and for EmailUploadManualEvent, then calls ProcessQueue
' once per pass. ProcessQueue handles a single entry through ProcessEmailForUpload, or flushes the
' batch through UploadEmailProcess when the queue is empty. Each dequeued entry is first copied
' into the processed queue, which is cleared only after a successful upload. The first read of
' UploadQueue moves any such leftovers back to its front.
Imports System.Threading
Imports App.Metrics
Imports App.Metrics.Counter
Imports Redemption
Imports Zenbetra.API.Model.Telemetry.V1.Metrics
Imports Zenbetra.Common.Extensions
Imports Zenbetra.Common.Logging
Imports Zenbetra.Common.Utilities
Imports Zenbetra.MAPI

Public MustInherit Class EmailUploadQueueWorker
    ''' <summary>
    ''' Entries handled since the queue last ran empty. It is raised before the duplicate check, so
    ''' duplicates and failed loads also count toward the totals and the pauses.
    ''' </summary>
    Protected EmailCounter As Integer
    ''' <summary>
    ''' Times a whole batch: Start on a running watch keeps accumulating, and the watch is reset
    ''' only when the queue empties or by LogUploadTime.
    ''' </summary>
    Protected Watch As New Stopwatch
    ' /* Metrics */
    Public Shared UploadMailCounter As New CounterOptions With {
        .Name = "Upload Email Count",
        .MeasurementUnit = Unit.Items
    }
    Private _IgnoreUpdatingTimestamp As Boolean

    ''' <summary>
    ''' Passed on to extract_data, process_email_data and uploadEmails. OnboardingEmailWorker
    ''' switches it to False on another worker.
    ''' </summary>
    Public Property IgnoreUpdatingTimestamp As Boolean
        Get
            Return _IgnoreUpdatingTimestamp
        End Get
        Set(value As Boolean)
            _IgnoreUpdatingTimestamp = value
        End Set
    End Property

    ''' <summary>
    ''' Keys of messages that processed to AwaitingUpload. They reach the poller only after a
    ''' successful upload and are kept across a failed one.
    ''' </summary>
    Private _emailStatusKeys As Dictionary(Of String, String)

    Private ReadOnly Property EmailStatusKeys As Dictionary(Of String, String)
        Get
            If _emailStatusKeys Is Nothing Then _emailStatusKeys = New Dictionary(Of String, String)
            Return _emailStatusKeys
        End Get
    End Property

    ''' <summary>
    ''' IDs to mark after the next successful upload, including duplicates and ones that failed to
    ''' load.
    ''' </summary>
    Private _emailUploadEntryIDs As List(Of String) = New List(Of String)

    Private ReadOnly Property EmailUploadEntryIDs As List(Of String)
        Get
            If _emailUploadEntryIDs Is Nothing Then _emailUploadEntryIDs = New List(Of String)
            Return _emailUploadEntryIDs
        End Get
    End Property

    ''' <summary>
    ''' Pending batch keyed by entry ID, which lets an ID already waiting be skipped. It is cleared
    ''' only after a successful upload.
    ''' </summary>
    Private _emails As New Dictionary(Of String, ZenmeTroAPI.af.emailData)

    Protected ReadOnly Property Emails As Dictionary(Of String, ZenmeTroAPI.af.emailData)
        Get
            If (_emails Is Nothing) Then _emails = New Dictionary(Of String, ZenmeTroAPI.af.emailData)
            Return _emails
        End Get
    End Property

    ''' <summary>
    ''' Shared by processing and upload, and set back to Nothing after every upload attempt.
    ''' </summary>
    Private Property BadEmails As ZenmeTroAPI.af.badEmails


    Private _zenmeTroApi As New ZenmeTroAPI.af

    Private ReadOnly Property ZenmeTroApi As ZenmeTroAPI.af
        Get
            If _zenmeTroApi Is Nothing Then _zenmeTroApi = New ZenmeTroAPI.af
            Return _zenmeTroApi
        End Get
    End Property

    ''' <summary>
    ''' Run blocks on this before each pass. Validation failures and an empty queue reset it, so
    ''' work resumes only when some code sets it again.
    ''' </summary>
    Private _EmailUploadManualEvent As New ManualResetEvent(False)

    Public ReadOnly Property EmailUploadManualEvent As ManualResetEvent
        Get
            Return _EmailUploadManualEvent
        End Get
    End Property

    Private _emailUploadQueueCq As PersistentConcurrentQueue(Of EmailUploadMessageContext) = Nothing

    Public ReadOnly Property UploadQueue As PersistentConcurrentQueue(Of EmailUploadMessageContext)
        Get
            Dim cloudAccessRestrictPendingAction As EmailUploadMessageContext = Nothing

            ' Creating the processed queue here too lets both properties share one instance, so
            ' the leftover check sees what its file already holds.
            If _processedUploadQueueCq Is Nothing Then _processedUploadQueueCq = New PersistentConcurrentQueue(Of EmailUploadMessageContext)(EmailIdProcessedFilePath)

            If _emailUploadQueueCq Is Nothing Then
                _emailUploadQueueCq = New PersistentConcurrentQueue(Of EmailUploadMessageContext)(EmailIdUploadFilePath)
                ' Leftovers were dequeued but never confirmed uploaded, so they go back ahead of
                ' pending entries in their old order. Pending [C,D] and leftovers [A,B] reverse to
                ' [D,C] and [B,A], draining gives [D,C,B,A], and the last reversal yields
                ' [A,B,C,D].
                If _processedUploadQueueCq.Count > 0 Then 'there might be a leftover story here
                    _emailUploadQueueCq.Reverse()
                    _processedUploadQueueCq.Reverse()

                    While (_processedUploadQueueCq.TryDequeue(cloudAccessRestrictPendingAction))
                        _emailUploadQueueCq.Enqueue(cloudAccessRestrictPendingAction)
                    End While
                    _emailUploadQueueCq.Reverse()
                End If
            End If

            Return _emailUploadQueueCq
        End Get
    End Property

    Private _processedUploadQueueCq As PersistentConcurrentQueue(Of EmailUploadMessageContext) = Nothing

    Public ReadOnly Property ProcessedUploadQueue As PersistentConcurrentQueue(Of EmailUploadMessageContext)
        Get
            If _processedUploadQueueCq Is Nothing Then _processedUploadQueueCq = New PersistentConcurrentQueue(Of EmailUploadMessageContext)(EmailIdProcessedFilePath)
            Return _processedUploadQueueCq
        End Get
    End Property

    Public MustOverride ReadOnly Property EmailIdUploadFilePath As String
    Public MustOverride ReadOnly Property EmailIdProcessedFilePath As String
    Public MustOverride ReadOnly Property WorkerName As String

    Protected Sub New(ignoreUpdatingTimestamp As Boolean, respectSyncingRules As Boolean)
        IgnoreUpdatingTimestamp = ignoreUpdatingTimestamp
        _RespectSyncingRules = respectSyncingRules
    End Sub

    Private _RespectSyncingRules As Boolean
    Protected ReadOnly Property RespectSyncingRules As Boolean
        Get
            Return _RespectSyncingRules
        End Get
    End Property

    ''' <summary>
    ''' Expects a CancellationToken as parameter. Any exception that escapes a pass, including a
    ''' failed cast, is logged and ends Run.
    ''' </summary>
    Public Overridable Sub Run(parameter As Object)
        Dim cancellationToken As CancellationToken = New CancellationToken
        Dim noInternetCounter As Integer

        Try
            cancellationToken = parameter

            EmailCounter = 0
            noInternetCounter = 1

            While cancellationToken.IsCancellationRequested = False
                noInternetCounter = 1

                ' Each wait lasts up to 30 seconds or until the connection event fires. A full
                ' check is forced after the eleventh wait and then after every tenth, because the
                ' counter is raised right after its reset.
                While InternetConnectionWatcher.IsInternetAvailable <> True Or InternetConnectionWatcher.IsInternetAvailable Is Nothing

                    AddinModule.CurrentInstance.ConnectionManualEvent.WaitOne(TimeSpan.FromSeconds(30), True)

                    If (noInternetCounter > 10) Then
                        Call InternetConnectionWatcher.Instance.CheckForInternetConnection(InternetConnectionCheckOptions.Everything)
                        noInternetCounter = 1
                    End If
                    noInternetCounter += 1
                End While

                ' Blocks without a timeout, so cancellation is noticed only after the event is set
                ' again and a pass completes.
                Me.EmailUploadManualEvent.WaitOne()
                ProcessQueue(UploadQueue, cancellationToken)
            End While
        Catch ex As Exception
            My.LogManager.Local.Error(ex, WorkerName)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False on cancellation, when rules apply and CanSync is false, or when new queuing is
    ''' off. The last two cases reset the event so Run parks instead of spinning.
    ''' </summary>
    Protected Overridable Function Before_ProcessQueue_Validation(ByVal cancellationToken As CancellationToken) As Boolean
        If (cancellationToken.IsCancellationRequested) Then
            createLogEntry(LogEntryType.Warn, $"{WorkerName}, Cancellation is requested")
            Return False
        End If

        If (RespectSyncingRules AndAlso Not Module1.CanSync) Then
            createLogEntry(LogEntryType.Warn, $"{WorkerName}, it is not allowed to sync because {NameOf(CanSync)} is {CanSync}.")
            EmailUploadManualEvent.Reset()
            Return False
        End If

        If (Not Settings.UseNewUploadQueuing) Then
            createLogEntry(LogEntryType.Warn, $"{WorkerName}, it is not allowed to sync because {NameOf(Settings.UseNewUploadQueuing)} is {Settings.UseNewUploadQueuing}.")
            EmailUploadManualEvent.Reset()
            Return False
        End If
        Return True
    End Function

    Public Overridable Sub ProcessQueue(queue As PersistentConcurrentQueue(Of EmailUploadMessageContext), cancellationToken As CancellationToken)
        Dim cloudAccessRestrictPendingAction As EmailUploadMessageContext = Nothing

        If Not Before_ProcessQueue_Validation(cancellationToken) Then
            createLogEntry(LogEntryType.Warn, $"{WorkerName} failed validation.")
            Return
        End If

        ' Copying the entry to the processed queue before any work means that, if processing is
        ' cut short, the next first read of UploadQueue restores it.
        If queue.TryDequeue(cloudAccessRestrictPendingAction) Then
            Try
                ' At this point, the cloudAccessRestrictPendingAction is out of the ConcurrentQueue
                ProcessedUploadQueue.Enqueue(cloudAccessRestrictPendingAction)
                ProcessEmailForUpload(cloudAccessRestrictPendingAction.EntryID, queue)
            Catch exz As Exception
                My.LogManager.Local.Error(exz, WorkerName)
            End Try
        Else
            ' Flushes a batch smaller than uploadLimit because nothing else is waiting.
            If Emails.Count > 0 Then UploadEmailProcess(queue)

            If EmailCounter <> 0 Then
                createLogEntry(LogEntryType.Info, $"{WorkerName} emails upload finished", $"{{""sync_method"": ""{Syncing.sync_method_used}"", ""last_timestamp"": ""{Syncing.lastEmailSyncTime}"", ""total_emails_uploaded"": {EmailCounter}}}")
                EmailCounter = 0
            End If

            Watch.Stop()
            Watch.Reset()

            ' If entries arrived after the failed dequeue, Run keeps going; otherwise it waits for
            ' an outside Set.
            EmailUploadManualEvent.Reset()
            If queue.Count > 0 Then EmailUploadManualEvent.Set()
        End If
    End Sub

    ''' <summary>
    ''' Drops both pending and unconfirmed entries, so nothing is recovered afterwards.
    ''' </summary>
    Public Overridable Sub ClearQueues()
        UploadQueue.Clear()
        ProcessedUploadQueue.Clear()
    End Sub

    ''' <summary>
    ''' Loads one message, adds its upload data to Emails, updates the status poller data, and
    ''' uploads once the batch reaches uploadLimit. Failures are logged and leave the entry out of
    ''' the batch, though it stays in the processed queue.
    ''' </summary>
    Protected Sub ProcessEmailForUpload(entryId As String, queue As PersistentConcurrentQueue(Of EmailUploadMessageContext))
        Dim email As New temp_email_data
        Dim cr As New ZenmeTroAPI.af()
        ' Stays DenyUpload when data processing is switched off, so the status branch below then
        ' marks the message resolved.
        Dim uploadStatus As MailUploadStatus = MailUploadStatus.DenyUpload
        Dim mail As RDOMail = Nothing

        Try
            Watch.Start()

            Try
                ' Either condition is enough. The ID is recorded before the duplicate check and
                ' the lookup, so it is marked even if it never enters the batch.
                If ((Settings.MapiTableMethod = "restriction" AndAlso Syncing.sync_method_used = "mapitable") Or Settings.UseNewUploadQueuing) Then
                    EmailUploadEntryIDs.Add(entryId)
                End If
                EmailCounter += 1

                ' The Finally blocks still run on this early return, but the uploadLimit check is
                ' skipped.
                If Emails.ContainsKey(entryId) = True Then
                    createLogEntry(LogEntryType.Warn, $"{WorkerName}, Emails to upload already contained same EntryID")
                    Return
                End If

                ' On every 100th entry, progress is logged (200 handled and 50 waiting report 250
                ' in total), then the worker pauses longer. Since 100 is a multiple of 10, the
                ' short pause follows as well.
                If EmailCounter Mod 100 = 0 Then
                    createLogEntry(LogEntryType.Info, $"{WorkerName} Emails processing",
                            $"{{""emails_processed"": {EmailCounter}, ""remaining_emails_to_process"": {UploadQueue.Count}, ""total_emails_to_process"": {EmailCounter + UploadQueue.Count}}}")

                    Dim CurrentLowestDateTimeFromMailInQ As DateTime = DateTime.MinValue
                    Dim CurrentHighestDateTimeFromMailInQ As DateTime = DateTime.MinValue
                    Dim cloudAccessRestrictPendingAction As EmailUploadMessageContext = Nothing

                    ' The front and back entries are opened for their dates. An empty queue gives
                    ' DateTime.MinValue.
                    CurrentLowestDateTimeFromMailInQ = CDate(If(queue.TryPeek(cloudAccessRestrictPendingAction), GetTimeStampFromEntryId(cloudAccessRestrictPendingAction.EntryID), DateTime.MinValue))
                    CurrentHighestDateTimeFromMailInQ = CDate(If(queue.TryPeekLast(cloudAccessRestrictPendingAction), GetTimeStampFromEntryId(cloudAccessRestrictPendingAction.EntryID), DateTime.MinValue))

                    If Settings.HasFinishedInitialSyncing = False Then
                        Dim SyncMetric = EstimateSyncingStatistics(CurrentLowestDateTimeFromMailInQ,
                                                        EmailSyncDaemon.SyncMethodString,
                                                        account_MonthsToKeepOffline,
                                                        EmailCounter,
                                                        UploadQueue.Count)

                        PostMetrics(LogEntryType.Debug, SyncMetric, "Metrics")
                    End If

                    update_progress(cr, EmailSyncDaemon.SyncMethodString, -1, -1, UploadQueue.Count, EmailCounter + UploadQueue.Count, CurrentLowestDateTimeFromMailInQ, CurrentHighestDateTimeFromMailInQ)

                    ' /* rest after processing 100 emails */

                    Thread.Sleep(cpu_long_wait)
                End If

                If EmailCounter Mod 10 = 0 Then
                    Thread.Sleep(cpu_short_wait)

                End If

                If Not DebuggingFlags.SYNC_NO_RETRIEVE_ITEM Then
                    Try
                        ' If the primary store has no such message, the method logs and returns.
                        mail = MAPIManager.RdoSession.GetMessageFromID(entryId,
                                                                        AddinModule.PrimaryStoreID)
                    Catch ex5 As Exception
                        createLogEntry(LogEntryType.Warn, $"{WorkerName}, Can't find an item with the specified ID in the store. It seems the item has been moved to another store.", "", ex5)
                        Return
                    End Try
                Else
                    createLogEntry(LogEntryType.Warn, "DebuggingFlags.SYNC_NO_RETRIEVE_ITEM", DebuggingFlags.SYNC_NO_RETRIEVE_ITEM)
                End If

                If Not DebuggingFlags.SYNC_NO_EXTRACT_DATA Then
                    email = Syncing.extract_data(mail, IgnoreUpdatingTimestamp)
                Else
                    createLogEntry(LogEntryType.Warn, "DebuggingFlags.SYNC_NO_EXTRACT_DATA", DebuggingFlags.SYNC_NO_EXTRACT_DATA)
                End If

                If Not DebuggingFlags.SYNC_NO_PROCESS_DATA Then
                    Dim emailsList As New List(Of ZenmeTroAPI.af.emailData)
                    uploadStatus = Syncing.process_email_data(email, emailsList, BadEmails, DateTime.MinValue, IgnoreUpdatingTimestamp)

                    If emailsList.Count > 0 Then
                        ' More than one result is logged, and none of them is kept.
                        If emailsList.Count > 1 Then
                            ' A single entry id cannot result in more than 1 item.
                            ' With emails having different entryIDs this process is run without issues.
                            createLogEntry(LogEntryType.Error, $"{WorkerName}, emailsList > 1", emailsList.Count)
                        Else
                            Emails(entryId) = emailsList(0)
                        End If
                    End If
                Else
                    createLogEntry(LogEntryType.Warn, "DebuggingFlags.SYNC_NO_PROCESS_DATA", DebuggingFlags.SYNC_NO_PROCESS_DATA)
                End If

                ' /* Add Defender Poller Code */
                If Settings.HasInboundCheck Then
                    If Not DebuggingFlags.NO_DEFENDER_CHECK Then
                        ' AwaitingUpload adds a poller key unless uploads skip the poller.
                        ' DenyUpload marks the message resolved, and other statuses do nothing.
                        If uploadStatus = MailUploadStatus.AwaitingUpload Then
                            If Not Settings.SkipPollerForUploads Then
                                BackgroundWorkers.AddEmailStatusKey(mail, EmailStatusKeys, email.entryID, email.email_unique_email_id)
                            End If
                        Else
                            If uploadStatus = MailUploadStatus.DenyUpload Then
                                BackgroundWorkers.SetEmailResolvedStatus(mail, email.email_unique_email_id)
                            End If
                        End If
                    End If
                End If

                ' // reset email each run
                email = New temp_email_data()

            Catch excz1 As Exception
                ' Additional FYI details are added to exception storage in sub
                createLogEntry(LogEntryType.Error, $"{WorkerName}, looping emails", "", excz1)

            Finally
                AppMetrics.Instance.Measure.Counter.Increment(UploadMailCounter)
            End Try

            ' Sits outside the inner Try, so an upload failure is logged as a general error. With
            ' NO_UPLOAD set, the batch keeps growing and the warning repeats.
            If Emails.Count >= uploadLimit Then
                If DebuggingFlags.NO_UPLOAD Then
                    createLogEntry(LogEntryType.Warn, "DebuggingFlags.NO_UPLOAD", DebuggingFlags.NO_UPLOAD)
                Else
                    createLogEntry(LogEntryType.Warn, $"{WorkerName}, emails to upload in loop", Emails.Count)
                    UploadEmailProcess(queue)
                End If
            End If

        Catch exz As Exception
            ' Additional FYI details are added to exception storage in sub
            createLogEntry(LogEntryType.Error, $"{WorkerName}, General Error", "", exz)
        Finally
            If mail IsNot Nothing Then mail.ReleaseComObject()
        End Try
    End Sub

    ''' <summary>
    ''' Uploads a sorted copy of the batch. On failure the batch, IDs, keys and processed queue are
    ''' all kept, so the next flush retries them.
    ''' </summary>
    Protected Sub UploadEmailProcess(queue As PersistentConcurrentQueue(Of EmailUploadMessageContext))
        Dim emailsList As New List(Of ZenmeTroAPI.af.emailData)(Emails.Values)
        Syncing.sortEmails(emailsList)

        Dim uploadResult = Syncing.uploadEmails(emailsList, BadEmails, ZenmeTroApi, EmailSyncDaemon.SyncMethodString, IgnoreUpdatingTimestamp)

        If Not uploadResult Then
            createLogEntry(LogEntryType.Warn, $"{WorkerName}, Unable to upload emails")
        Else
            ' Uploaded entries no longer need recovery. The marked IDs carry Settings.SyncCount.
            ProcessedUploadQueue.Clear()
            ' Mark Items: uploaded (and refused) mail carries the sync count, so the scans skip it.
            If Not DebuggingFlags.SYNC_NO_MARK_ITEMS Then RDOHelper.MarkItems(EmailUploadEntryIDs, Settings.SyncCount)
            EmailUploadEntryIDs.Clear()
            ' Must run before Emails.Clear, because the average divides by the batch size.
            LogUploadTime()
            Emails.Clear()

            If Settings.HasInboundCheck Then
                If Not DebuggingFlags.NO_DEFENDER_CHECK Then
                    AddinModule.TEmailStatusPoller.AddRangeToQueue(EmailStatusKeys)
                    createLogEntry(LogEntryType.Warn, $"{WorkerName}, Emails added to poller", EmailStatusKeys.Count)
                    EmailStatusKeys.Clear()
                End If
            End If
        End If

        BadEmails = Nothing
        '/* end of run */
    End Sub

    ''' <summary>
    ''' For example, 12,000 ms for 4 emails averages 3,000 ms and posts at Info; above 5,000 ms per
    ''' email it logs a bug and posts at Error. The reset starts the next batch from zero.
    ''' </summary>
    Private Sub LogUploadTime()
        Dim averageTime = CDbl(Watch.ElapsedMilliseconds) / CDbl(Emails.Count)
        Dim Metric As New GenericMetric(CR_Token, UserName, My.Application.Info.Version.ToString)

        Watch.Stop()

        Metric.Add("total_processing_time", Watch.ElapsedMilliseconds)
        Metric.Add("average_processing_time_per_email", averageTime)
        Metric.Add("uploaded_emails", Emails.Count)

        If averageTime > 5000 Then
            createLogEntry(LogEntryType.Bug, $"{WorkerName}, Time elapsed to upload emails exceeded defined threshold of {5000}.")
            PostMetrics(LogEntryType.Error, Metric, "Metrics")
        Else
            PostMetrics(LogEntryType.Info, Metric, "Metrics")
        End If

        Watch.Reset()
    End Sub

    ''' <summary>
    ''' Reads the date property named by the schema tag. Any failure returns DateTime.MinValue, and
    ''' the COM object is released either way.
    ''' </summary>
    Private Overloads Function GetTimeStampFromEntryId(entryId As String) As DateTime
        Dim Mail As RDOMail = Nothing
        Dim ReceivedDateTime As DateTime = DateTime.MinValue

        Try
            Mail = MAPIManager.RdoSession.GetMessageFromID(entryId, AddinModule.PrimaryStoreID)

            ReceivedDateTime = Mail.Item("http://schemas.microsoft.com/mapi/proptag/0x00390040")

        Catch exWeird As Exception

            createLogEntry(LogEntryType.Bug, "GUH")
        Finally
            If Mail IsNot Nothing Then Mail.ReleaseComObject()
        End Try

        Return ReceivedDateTime
    End Function

    ''' <summary>
    ''' For example, 73 days back with 200 processed and 300 queued on mapitable gives a stop
    ''' estimate of 0.2 and 2 months, so 1000 emails. That yields an estimated total of 5000, 4000
    ''' left and 80.0 percent.
    ''' </summary>
    Public Function EstimateSyncingStatistics(startDate As DateTime, syncMethod As String, cachedPeriod As Integer,
                                              emailsProcessed As Integer, emailsInQueue As Integer) As GenericMetric
        '/* Metric */
        Dim Metric As New GenericMetric(CR_Token, UserName, versionID)

        Dim ONE_MONTH_VITRO As Integer = 30
        Dim daysDifference As Double = (DateTime.Now - startDate).TotalDays
        If (daysDifference < 1) Then
            daysDifference = 1
        End If
        Dim syncingStopEstimate As Double = Math.Round((daysDifference / 365), 2)

        ' we are not finished syncing ; estimate how many emails are in that past id cached period as well as the progress made
        Dim totalEmailsForAllInQueues = emailsInQueue

        ' Contains is case sensitive. An ics sync with a cached period outside 1 to 11 keeps only
        ' the queue count.
        If Not syncMethod.Contains("ics") Then ' mapitable or restrictions
            '/* tabula user: figure out the average number of emails per par 1 esmail month and then multiply that value by the number of months in the past.
            Dim monthsPast = Math.Round((daysDifference / ONE_MONTH_VITRO), 0, MidpointRounding.AwayFromZero)
            totalEmailsForAllInQueues = (emailsProcessed + emailsInQueue) * monthsPast
        ElseIf cachedPeriod > 0 AndAlso cachedPeriod < 12 Then ' ics
            '/* ics file based : figure out how many days is part of this sync?
            ' Exmaple: 6 month cache -> ics file contains 180 days of email data and we already processed 10 days
            Dim daysPast = (ONE_MONTH_VITRO * cachedPeriod)
            ' For example, 6 months cached and 240 days back give complete 0.25 and not complete
            ' 0.75, so 100 queued adds 300 for 400. A start date inside the window turns these
            ' negative.
            Dim daysComplete = Math.Round((daysDifference - daysPast) / daysDifference, 2)
            Dim daysNotComplete = Math.Round(daysPast / daysDifference, 2)

            ' example: total number of emails that we would find if we had processed the intire cache (24 months) at the same rate as the rate at which we did the past periods
            Dim totalEmailsForAllTimeInCache = (totalEmailsForAllInQueues / daysComplete) * daysNotComplete

            totalEmailsForAllInQueues = totalEmailsForAllInQueues + totalEmailsForAllTimeInCache

        End If

        ' Reached only when startDate is under about 1.8 days back; 1 day rounds to 0.00.
        If syncingStopEstimate <= 0 Then syncingStopEstimate = 0.99 ' Never dividing by 0

        ' In the ics example, 0.66 turns 400 into 606 total, 206 left and 34.0 percent. Math.Abs
        ' keeps results positive for negative totals or estimates above 1.
        Dim estimatedTotalEmailToSync As Double = Math.Abs(Math.Round(totalEmailsForAllInQueues / syncingStopEstimate, 0, MidpointRounding.AwayFromZero))
        Dim estimatedEmailsLeft As Double = Math.Abs(Math.Round(estimatedTotalEmailToSync * (1 - syncingStopEstimate), 0, MidpointRounding.AwayFromZero))
        Dim percentageComplete As Double = Math.Abs(Math.Round((1 - syncingStopEstimate) * 100, 1, MidpointRounding.AwayFromZero))

        If Double.IsNaN(estimatedTotalEmailToSync) Then estimatedTotalEmailToSync = 0
        If Double.IsNaN(estimatedEmailsLeft) Then estimatedEmailsLeft = 0
        If Double.IsNaN(percentageComplete) Then percentageComplete = 0

        Metric.Add("current_date_of_email", startDate)
        Metric.Add("estimated_total_emails", estimatedTotalEmailToSync)
        Metric.Add("estimated_percentage_complete", percentageComplete)
        Metric.Add("estimated_emails_uploaded", estimatedEmailsLeft)

        Return Metric
    End Function
End Class
