Imports Zenbetra.API.Model.Scribe.V1.Emails.Status

''' <summary>
''' Payload queued for each item whose status has a warning pane; message UpdateDefenderUI applies it to the
''' windows showing the item. Both values are fixed at construction.
''' </summary>
Public Class DefenderNotificationContext

    Public Sub New(entryID As String, status As EmailStatus)
        Me.EntryID = entryID
        Me.Status = status
    End Sub

    Public ReadOnly Property EntryID As String

    Public ReadOnly Property Status As EmailStatus

End Class
