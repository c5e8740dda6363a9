' Maps an incoming check-email request into the ElveNix.IO Email model. ConvertEmailInput is the
' entry point: it copies the scalar fields directly and hands the sender, attachments and
' recipients to the three helper functions. Folder, Headers and HtmlBody have no counterpart in
' the request, so they are set to empty values rather than left Nothing.
Imports ZenmeTroAPI.af
Imports ElveNix.IO

Public Class CheckEmailHelper
    Public Shared Function ConvertEmailInput(checkEmailInput As checkEmailBus) As Email
        Dim Email As New Email With {
            .Attachments = GetAttachments(checkEmailInput.emailAttachments),
            .Body = checkEmailInput.emailBody,
            .TsEmailId = checkEmailInput.TS_email_Id,
            .TsTrackingId = checkEmailInput.TS_tracking_ID,
            .Recipients = GetRecipients(checkEmailInput.ai_recipients),
            .Sender = GetSender(checkEmailInput.sender),
            .ReplyTo = checkEmailInput.replyTo,
            .Subject = checkEmailInput.emailSubject,
            .Folder = String.Empty,
            .Headers = New List(Of String),
            .HtmlBody = String.Empty
            }

        Return Email
    End Function

    ''' <summary>
    ''' Copies the three sender fields one-to-one; senderInput is used without a check, so the
    ''' request must carry a sender.
    ''' </summary>
    Public Shared Function GetSender(senderInput As sender_check_email) As Sender
        Return New Sender With {
            .SendOnBehalfOf = senderInput.send_on_behalf_of,
            .Address = senderInput.address,
            .Name = senderInput.name
            }
    End Function

    ''' <summary>
    ''' Builds a new list in the input's order, so an empty input yields an empty list; the input
    ''' itself must not be Nothing.
    ''' </summary>
    Public Shared Function GetAttachments(attachmentsInput As IEnumerable(Of ZenmeTroAPI.af.attachment)) As IEnumerable(Of ElveNix.IO.Attachment)
        Dim attachments As New List(Of ElveNix.IO.Attachment)()
        For Each inputAttachment In attachmentsInput
            attachments.Add(New ElveNix.IO.Attachment With {
                            .Name = inputAttachment.name,
                            .Bytes = inputAttachment.bytes,
                            .Id = inputAttachment.id
                            })
        Next
        Return attachments
    End Function

    ''' <summary>
    ''' Copies each recipient field as given, without validating the type, name or domain, and keeps
    ''' the input order.
    ''' </summary>
    Public Shared Function GetRecipients(recipientsInput As IEnumerable(Of newRecipient)) As IEnumerable(Of Contact)
        Dim recipients As New List(Of Contact)
        For Each recipient In recipientsInput
            recipients.Add(New Contact With {
                           .RecipientType = recipient.recipient_type,
                           .EmailName = recipient.email_name,
                           .Name = recipient.name,
                           .EmailDomain = recipient.email_domain,
                           .Address = recipient.address
                           })
        Next
        Return recipients
    End Function
End Class
