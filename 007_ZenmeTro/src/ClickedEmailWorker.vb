''' <summary>
''' Gives the shared queue worker its own upload and processed-ID files and a log name taken from
''' its type. It passes False for syncing rules, so Module1.CanSync never blocks its passes.
''' </summary>
Public Class ClickedEmailWorker
    Inherits EmailUploadQueueWorker

    Public Overrides ReadOnly Property WorkerName As String
        Get
            Return Me.GetType.FullName
        End Get
    End Property

    Public Overrides ReadOnly Property EmailIdUploadFilePath As String
        Get
            Return $"{Module1.SyncingDataFolderPath}\clicked_upload_email_ids.json"
        End Get
    End Property

    Public Overrides ReadOnly Property EmailIdProcessedFilePath As String
        Get
            Return $"{Module1.CacheDataFolderPath}\clicked_processed_email_ids.json"
        End Get
    End Property

    Public Sub New(ignoreUpdatingTimestamp As Boolean)
        MyBase.New(ignoreUpdatingTimestamp, False)
    End Sub
End Class
