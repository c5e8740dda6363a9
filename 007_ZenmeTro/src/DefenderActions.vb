Imports System.Net.Http
Imports Redemption
Imports Zenbetra.API.Model.Scribe.V1.Emails.Feedback
Imports Zenbetra.Common.Logging
Imports Zenbetra.MAPI

''' <summary>
''' What "Report and Delete" does with one item once the ribbon handler has closed it: report it
''' to the service as phishing, send it to the malicious mailbox, or delete it.
''' </summary>
Public Class DefenderActions

    Public Property UniqueEmailId As String
    Public Property EmailEntryId As String
    Public Property StoreEntryId As String
    Public Property ValidationFunction As Func(Of HttpResponseMessage, Boolean)

    Public Async Function ReportFeedback() As Task
        Dim response = Await AddinModule.ZenbetraWebClient.SubmitUserEmailFeedbackAsync(UserName, UniqueEmailId, EmailUpdateType.phishing, ValidationFunction)
        createLogEntry(LogEntryType.Info, "Reported email as phishing", $"{UniqueEmailId}: {response.IsSuccessful}")
    End Function

    ''' <summary>
    ''' Sends the item to the malicious mailbox alert's recipients; sendLog deletes it after.
    ''' </summary>
    Public Sub DoSendEmail(state As Object)
        Try
            AutoForwardBackground.sendLog(EmailEntryId, StoreEntryId, Settings.MailiciousMailboxAlert, AlertType.MaliciousMailbox, True)
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "Sending the reported email failed", UniqueEmailId, ex)
        End Try
    End Sub

    Public Sub DoDeleteEmail(state As Object)
        Try
            Dim mail As RDOMail = MAPIManager.RdoSession.GetMessageFromID(EmailEntryId, StoreEntryId)
            mail.Delete(redDeleteFlags.dfMoveToDeletedItems)
            createLogEntry(LogEntryType.Info, "Reported email deleted", UniqueEmailId)
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "Deleting the reported email failed", UniqueEmailId, ex)
        End Try
    End Sub

End Class
