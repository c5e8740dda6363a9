Imports Zenbetra.Common.Logging

Public Class OnboardingEmailWorker
    Inherits EmailUploadQueueWorker

    Public Overrides ReadOnly Property WorkerName As String
        Get
            Return Me.GetType.FullName
        End Get
    End Property

    Public Overrides ReadOnly Property EmailIdUploadFilePath As String
        Get
            Return $"{Module1.SyncingDataFolderPath}\onboarding_upload_email_ids.json"
        End Get
    End Property

    Public Overrides ReadOnly Property EmailIdProcessedFilePath As String
        Get
            Return $"{Module1.CacheDataFolderPath}\onboarding_processed_email_ids.json"
        End Get
    End Property

    Public Sub New(ignoreUpdatingTimestamp As Boolean)
        MyBase.New(ignoreUpdatingTimestamp, True)
    End Sub

    ''' <summary>
    ''' Same flow as the base class. When the queue drains, it also finishes the catch-up sync or
    ''' asks the sync thread for more.
    ''' </summary>
    Public Overrides Sub ProcessQueue(queue As Zenbetra.Common.Utilities.PersistentConcurrentQueue(Of EmailUploadMessageContext), cancellationToken As System.Threading.CancellationToken)
        Dim cloudAccessRestrictPendingAction As EmailUploadMessageContext = Nothing

        'return or continue based on executing conditions
        If Not MyBase.Before_ProcessQueue_Validation(cancellationToken) Then
            createLogEntry(LogEntryType.Warn, $"{WorkerName} failed validation.")
            Return
        End If

        If queue.TryDequeue(cloudAccessRestrictPendingAction) Then
            Try
                ' At this point, the cloudAccessRestrictPendingAction is out of the ConcurrentQueue
                ProcessedUploadQueue.Enqueue(cloudAccessRestrictPendingAction)
                ProcessEmailForUpload(cloudAccessRestrictPendingAction.EntryID, queue)
            Catch exz As Exception
                ' Additional FYI details are added to exception storage in sub
                My.LogManager.Local.Error(exz, "OnboardingEmailWorker")
            End Try
        Else

            ' No more to sync means this drain ends the catch-up. The full sync is marked
            ' complete, and the send/receive worker starts updating the timestamp again.
            If moreToSyncFlag = False Then
                ' This is the left over from the last of the catchup items

                EmailSyncDaemon.FullSyncCompleted = True

                ' /* Make sure we update the timestamp if we have been ignoring it */
                AddinModule.CurrentInstance.SendReceiveEmailUploadWorker.IgnoreUpdatingTimestamp = False
            End If

            If Emails.Count > 0 Then UploadEmailProcess(queue)

            If EmailCounter <> 0 Then
                createLogEntry(LogEntryType.Info, "Startup sync finished", $"{{""sync_method"": ""{Syncing.sync_method_used}"", ""last_timestamp"": ""{Syncing.lastEmailSyncTime}"", ""total_emails_uploaded"": {EmailCounter}}}")
                EmailCounter = 0
            End If

            Watch.Stop()
            Watch.Reset()

            EmailUploadManualEvent.Reset()
            If queue.Count > 0 Then EmailUploadManualEvent.Set()

            ' The own event is reset before this signal, so a Set made after the sync thread
            ' refills the queue is not wiped out.
            If (moreToSyncFlag = True) Then
                ' Singal to the main sync thread that we are ready to sync more
                AddinModule.CurrentInstance.EmailSyncAutoResetEvent.Set()
            End If
        End If
    End Sub
End Class
