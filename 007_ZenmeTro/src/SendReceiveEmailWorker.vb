' Runs a background loop that, until cancelled, waits for internet connectivity, then for an
' upload signal, and passes the inherited upload queue to ProcessQueue only when the full sync has
' completed and syncing is allowed. Otherwise it logs the situation and resets the signal, so the
' next pass blocks until the signal is set again. Two JSON files hold pending upload IDs and
' processed IDs, and ClearEmailCache deletes both.
Imports System.Threading
Imports QueuedBackgroundWorker
Imports Zenbetra.Common
Imports Zenbetra.Common.Logging
Imports Zenbetra.Common.Util
Imports Zenbetra.Outlook.DB
Imports Zenbetra.Outlook.Objects
Imports Zenbetra.Outlook.Filters
Imports ZenmeTro.Out
Imports ZenmeTro.Threading
Imports Zenbetra.Windows.Util
Imports ws = Zenbetra.Windows.Util.WindowsEvents

Public Class SendReceiveEmailWorker
    Inherits EmailUploadQueueWorker

    Public Overrides ReadOnly Property WorkerName As String
        Get
            Return Me.GetType().FullName
        End Get
    End Property

    Public Overrides ReadOnly Property EmailIdUploadFilePath As String
        Get
            Return $"{SyncingDataFolderPath}\received_upload_email_ids.json"
        End Get
    End Property

    Public Overrides ReadOnly Property EmailIdProcessedFilePath As String
        Get
            Return $"{CacheDataFolderPath}\received_processed_email_ids.json"
        End Get
    End Property

    Public Sub New(ignoreUpdatingTimestamp As Boolean)
        MyBase.New(ignoreUpdatingTimestamp, True)
    End Sub

    Public Overrides Sub Run(parameter As Object)

        Dim _CancellationToken As CancellationToken = Nothing
        Try

            ' A parameter that is not a CancellationToken throws here and is logged by the outer
            ' handler, so Run ends without looping.
            _CancellationToken = CType(parameter, CancellationToken)
            EmailCounter = 0
            Dim indice As Integer = 1



            While _CancellationToken.IsCancellationRequested = False

                indice = 1
                ' Nothing counts as offline. Each pass waits up to 30 seconds on the connection
                ' event. The forced recheck first runs after the 11th wait and then after every
                ' 10th, because indice restarts at 1 and is incremented straight after.
                While (Not InternetConnectionWatcher.IsInternetAvailable Or InternetConnectionWatcher.IsInternetAvailable Is Nothing)
                    AddinModule.CurrentInstance.ConnectionManualEvent.WaitOne(TimeSpan.FromSeconds(30), True)
                    If indice > 10 Then
                        InternetConnectionWatcher.Instance.CheckForInternetConnection(InternetConnectionCheckOptions.Everything)
                        indice = 1
                    End If
                    indice += 1
                End While

                'if full sync is in progress, wait
                EmailUploadManualEvent.WaitOne()

                ' else process the View
                If (EmailSyncDaemon.FullSyncCompleted AndAlso CanSync) Then
                    ProcessQueue(UploadQueue, _CancellationToken)
                Else
                    createLogEntry(LogEntryType.TrackOnlyViolation, "FullSync in process (or add-in is not allowed to sync), entryID added to the receivedQueue", "", Nothing, "", "")
                    ' Resetting makes the WaitOne above block on the next pass, so the loop does
                    ' not spin while syncing is unavailable.
                    EmailUploadManualEvent.Reset()
                End If

            End While
        Catch ex As Exception
            ' Any exception ends the loop for good, and the worker does not restart itself.
            My.LogManager.Local.Error(ex, "ReceivedEmailWorker")
        End Try
    End Sub

    Public Sub ClearEmailCache()
        ' Each deletion catches its own errors, so a failure on the processed-IDs file still lets
        ' the upload-IDs file be deleted.
        ClearProcessedEmailCache()
        ClearSendReceiveEmailCache()
    End Sub

    Private Sub ClearSendReceiveEmailCache()
        Try
            If System.IO.File.Exists(EmailIdUploadFilePath) Then
                System.IO.File.Delete(EmailIdUploadFilePath)
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.CommonError, "general error", "", ex, "", "")
        End Try
    End Sub

    Private Sub ClearProcessedEmailCache()
        Try
            If System.IO.File.Exists(EmailIdProcessedFilePath) Then
                System.IO.File.Delete(EmailIdProcessedFilePath)
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.CommonError, "general error", "", ex, "", "")
        End Try
    End Sub

End Class
