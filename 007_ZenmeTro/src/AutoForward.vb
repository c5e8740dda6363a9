Imports Redemption
Imports Zenbetra.MAPI

''' <summary>
''' Compliance alerts sent straight from the Outbox, for when background checking is off (with it
''' on, AutoForwardBackground files them in the compliance folder first).
''' </summary>
Public Module AutoForward

    Public Sub populateCompliancRDORecipientList(addresses As List(Of String), recips As RDORecipients)
        For Each address In addresses
            recips.Add(address)
        Next
        recips.ResolveAll()
    End Sub

    ''' <summary>
    ''' The same alert mail as AutoForwardBackground.sendByUser: the saved message attached, the
    ''' warning, response and justification in the body, sent and not kept.
    ''' </summary>
    Public Sub sendByUser(folder_path As String, id As String, file_path As String, ComplianceAlert As ZenmeTroAPI.af.ComplianceAlert,
                          alertType As AlertType, isEmailSent As Boolean, Optional isFilterTriggerAlert As Boolean = False)
        Try
            Dim mail As RDOMail = MAPIManager.RdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderOutbox).Items.Add(rdoItemType.olMailItem)
            populateCompliancRDORecipientList(ComplianceAlert.forward_to, mail.Recipients)
            If mail.Recipients.Count = 0 Then Throw New Exception("No Recipients in Compliance Email")
            mail.Subject = ComplianceAlert.forward_subject
            Dim silent = ComplianceAlert.MessageType = String.Empty Or ComplianceAlert.MessageType = "none"
            Dim mailbody = If(isFilterTriggerAlert, String.Empty,
                "<p>Warning type: " & If(silent, "na (Silently track)", UCase(ComplianceAlert.MessageType)) & "<br>" &
                "User response: " & If(silent, "na", UCase(ComplianceAlert.UserSelection)) & "<br>" &
                "User justification: " & ComplianceAlert.UserJustificationText & "<br>" &
                "Email sent: " & isEmailSent & "</p>")
            mail.HTMLBody = ComplianceAlert.initial_message_forward + mailbody + ComplianceAlert.final_message_forward
            mail.Attachments.Add(file_path, rdoAttachmentType.olByValue, 1, id)
            mail.DeleteAfterSubmit = True
            RDOHelper.AddEmailHeaders(mail, alertType)
            mail.Send()
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.NormalMessage, $"Sending Alert Email from the Outbox, Alert Type: {alertType}", "", Nothing, "", "")
        Catch ex As Exception
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.ErrorMessage, "general error", "", ex, "", "")
        End Try
    End Sub

End Module
