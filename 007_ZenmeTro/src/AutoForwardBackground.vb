' Saves a mail item to a temporary file and sends a compliance alert email that carries that file
' as an attachment. The sendLog overloads turn their inputs into a ComplianceAlert and gate on the
' user's selection. They then hand off to saveEmailToFile, which picks .msg or .eml from the
' Exchange connection mode, and to sendByUser, which builds and sends the alert from the
' compliance folder. The temporary file is deleted afterwards. All steps share the session from
' MAPIManager.RdoSession and the module-level connection_type and startUpDone values, and every
' failure is logged through createLogEntry instead of being rethrown.
Imports System.IO
Imports Redemption
Imports Zenbetra.Common
Imports Zenbetra.MAPI

Module AutoForwardBackground
    ''' <summary>
    ''' Core path: gate, save to a GUID-named temp file, send, then delete. saveEmailToFile catches
    ''' its own errors, so if the save fails file_path keeps its String.Empty value and is still
    ''' passed on to sendByUser.
    ''' </summary>
    Public Sub sendLog(item As IRDOMail, ComplianceAlert As ZenmeTroAPI.af.ComplianceAlert, alertType As AlertType, isEmailSent As Boolean, Optional isFilterTriggerAlert As Boolean = False)
        Dim folder_path As String
        Dim id As System.Guid
        Dim file_path As String = String.Empty

        ' An alert goes out unless the user chose "no", or it goes out even then when email_on_no
        ' is set. For example, "yes" sends, while "no" with email_on_no False sends nothing and
        ' leaves no temp file.
        If (ComplianceAlert.UserSelection <> "no") OrElse ComplianceAlert.email_on_no Then

            ' save item as an email to the temp folder
            folder_path = Module1.TempFolderPath
            ' A fresh GUID keeps temp file names from colliding between alerts. sendByUser also
            ' uses it as the attachment's display name.
            id = System.Guid.NewGuid()
            saveEmailToFile(item, folder_path, id.ToString, file_path)

            ' send log
            sendByUser(folder_path, id.ToString, file_path, ComplianceAlert, alertType, isEmailSent, isFilterTriggerAlert)
            My.LogManager.Local.Info("A temporary temp file: " & file_path)

            ' sendByUser catches its own exceptions, so the temp file is removed even when sending
            ' fails.
            deleteTempEmail(file_path)
        End If
    End Sub

    ''' <summary>
    ''' For a file the caller has already saved. It sends with the given id and path, but does not
    ''' delete the file; the caller keeps ownership of it.
    ''' </summary>
    Public Sub sendLog(id As String, ComplianceAlert As ZenmeTroAPI.af.ComplianceAlert, alertType As AlertType, isEmailSent As Boolean, filePath As String, Optional isFilterTriggerAlert As Boolean = False)
        Dim folder_path As String

        If (ComplianceAlert.UserSelection <> "no") OrElse ComplianceAlert.email_on_no Then
            ' send log
            folder_path = Module1.TempFolderPath
            sendByUser(folder_path, id, filePath, ComplianceAlert, alertType, isEmailSent, isFilterTriggerAlert)
            My.LogManager.Local.Info("A temporary temp file: " & filePath)
        End If
    End Sub

    ''' <summary>
    ''' Looks the message up by entry IDs and maps the Compliance model onto a ComplianceAlert. It
    ''' then runs the first overload and deletes the original message. With email_on_no False,
    ''' whether the alert is sent rests on UserSelection, which this initializer does not set.
    ''' </summary>
    Public Sub sendLog(itemEntryID As String, storeEntryID As String, Compliance As Zenbetra.API.Model.Scribe.V1.Emails.Status.Compliance, alertType As AlertType, isEmailSent As Boolean, Optional isFilterTriggerAlert As Boolean = False)
        Dim rdoSession As RDOSession = Nothing
        Dim item As RDOMail = Nothing

        Try
            rdoSession = MAPIManager.RdoSession

            item = rdoSession.GetMessageFromID(itemEntryID, storeEntryID)

            Dim alert As New ZenmeTroAPI.af.ComplianceAlert() With {
                .forward_to = Compliance.To,
                .forward_subject = Compliance.Subject,
                .email_on_no = False,
                .only_email_on_request = Compliance.OnlyEmailOnRequest,
                .initial_message_forward = Compliance.InitialMessageForward,
                .final_message_forward = Compliance.FinalMessageForward
            }

            sendLog(item, alert, alertType, isEmailSent, isFilterTriggerAlert)

            ' The RibbonItemDeleteMethod setting picks which Redemption delete flag is passed.
            ' Either way, the deletion runs after the alert attempt, whether or not the alert was
            ' sent.
            If Settings.RibbonItemDeleteMethod = Zenbetra.API.Model.Scribe.V1.Emails.Status.DeleteMethod.SoftDelete Then
                item.Delete(redDeleteFlags.dfMoveToDeletedItems)
            Else
                item.Delete(redDeleteFlags.dfSoftDelete)
            End If

        Catch ex As Exception
            ' A failed lookup or delete is logged here and not passed to the caller.
            createLogEntry(Logging.LogEntryType.ErrorMessage, "general error", "", ex, "", "")
        Finally
            If Not item Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(item)
                item = Nothing
            End If

            ' The session is released only when it was obtained, which keeps each
            ' MAPIManager.RdoSession access paired with one ReleaseSession call.
            If Not rdoSession Is Nothing Then
                MAPIManager.ReleaseSession()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Uses the same lookup, delete-flag choice and release pattern as the Compliance sendLog
    ''' overload, but sends no alert.
    ''' </summary>
    Public Sub DeleteEmail(itemEntryID As String, storeEntryID As String)
        Dim rdoSession As RDOSession = Nothing
        Dim item As RDOMail = Nothing

        Try
            rdoSession = MAPIManager.RdoSession

            item = rdoSession.GetMessageFromID(itemEntryID, storeEntryID)

            If Settings.RibbonItemDeleteMethod = Zenbetra.API.Model.Scribe.V1.Emails.Status.DeleteMethod.SoftDelete Then
                item.Delete(redDeleteFlags.dfMoveToDeletedItems)
            Else
                item.Delete(redDeleteFlags.dfSoftDelete)
            End If

        Catch ex As Exception
            createLogEntry(Logging.LogEntryType.ErrorMessage, "general error", "", ex, "", "")
        Finally
            If item IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(item)
                item = Nothing
            End If

            If rdoSession IsNot Nothing Then
                MAPIManager.ReleaseSession()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Maps the Compliance model the same way as the entry-ID overload, but always reports
    ''' isEmailSent as True. It does not delete the message.
    ''' </summary>
    Public Sub sendLog(rdoMail As RDOMail, Compliance As Zenbetra.API.Model.Scribe.V1.Emails.Status.Compliance, alertType As AlertType, Optional isFilterTriggerAlert As Boolean = False)
        Dim alert As New ZenmeTroAPI.af.ComplianceAlert() With {
                .forward_to = Compliance.To,
                .forward_subject = Compliance.Subject,
                .email_on_no = False,
                .only_email_on_request = Compliance.OnlyEmailOnRequest,
                .initial_message_forward = Compliance.InitialMessageForward,
                .final_message_forward = Compliance.FinalMessageForward
        }

        sendLog(rdoMail, alert, alertType, True, isFilterTriggerAlert)
    End Sub

    ''' <summary>
    ''' Writes the item into path, named by id. Online mode gives a Unicode .msg; any other mode
    ''' gives an RFC822 .eml. path is joined directly with id, so it must end with a separator:
    ''' "C:\tmp\" and "abc" give "C:\tmp\abc.eml".
    ''' </summary>
    Public Sub saveEmailToFile(item As RDOMail, path As String, id As String, ByRef file_path As String)
        Try
            If Not startUpDone Then
                ' Before startup has finished, connection_type is read from the session so the
                ' format choice below does not use an unset value.
                connection_type = MAPIManager.RdoSession.ExchangeConnectionMode
                createLogEntry(Logging.LogEntryType.DebugMessage, $"The add-in wasn't initialized yet. Getting the exchange connection type - {connection_type}", "", Nothing, "", "")
            End If

            If connection_type = rdoExchangeConnectionMode.olOnline Then
                file_path = path & id & ".msg"

                item.SaveAs(file_path, rdoSaveAsType.olMSGUnicode)
            Else
                file_path = path & id & ".eml"

                item.SaveAs(file_path, rdoSaveAsType.olRFC822_Redemption)
            End If
        Catch ex As Exception
            createLogEntry(Logging.LogEntryType.ErrorMessage, "general error", "", ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Accepts either an Outlook item or an RDOMail. In online mode it calls the object's own
    ''' SaveAs with the Outlook MSG constant. Otherwise it needs an RDOMail, so Outlook items are
    ''' converted first.
    ''' </summary>
    Public Sub saveEmailToFile(item As Object, path As String, id As String, ByRef file_path As String)
        Try
            If Not startUpDone Then
                connection_type = MAPIManager.RdoSession.ExchangeConnectionMode
                createLogEntry(Logging.LogEntryType.DebugMessage, $"The add-in wasn't initialized yet. Getting the exchange connection type - {connection_type}", "", Nothing, "", "")
            End If

            If connection_type = rdoExchangeConnectionMode.olOnline Then
                file_path = path & id & ".msg"

                item.SaveAs(file_path, Microsoft.Office.Interop.Outlook.OlSaveAsType.olMSGUnicode)
            Else
                Dim itm_rdo As RDOMail = Nothing

                If Not item Is Nothing And TypeOf item Is RDOMail Then
                    itm_rdo = item
                Else
                    ' The Outlook item is saved before conversion so that the Redemption object
                    ' reads its current contents from the store.
                    item.Save()

                    itm_rdo = MAPIManager.RdoSession.GetRDOObjectFromOutlookObject(item)
                End If

                file_path = path & id & ".eml"

                itm_rdo.SaveAs(file_path, rdoSaveAsType.olRFC822_Redemption)
            End If
        Catch ex As Exception
            createLogEntry(Logging.LogEntryType.ErrorMessage, "general error", "", ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the sending account, creates a mail item in the compliance folder, and fills in
    ''' recipients, subject, HTML body, reply-to address, the attachment and headers before sending.
    ''' When background checking is off, it defers to AutoForward.sendByUser instead.
    ''' </summary>
    Public Sub sendByUser(folder_path As String, id As String, file_path As String, ComplianceAlert As ZenmeTroAPI.af.ComplianceAlert,
                                 alertType As AlertType, isEmailSent As Boolean, Optional isFilterTriggerAlert As Boolean = False)
        Dim mailbody As String = String.Empty
        Dim alertLog As String = String.Empty
        Dim usersselection As String = String.Empty
        Dim email_sender_address As String = "Compliance Support <support@alerts.example>"

        Dim alertFolder As RDOFolder = Nothing
        Dim alertItems As RDOItems = Nothing
        Dim rdoSession As RDOSession = Nothing
        Dim accounts As RDOAccounts = Nothing
        Dim account As RDOAccount = Nothing
        Dim recips As RDORecipients = Nothing
        Dim ccMailRecipient As RDORecipient = Nothing
        Dim atts As RDOAttachments = Nothing
        Dim mail As RDOMail = Nothing
        Dim ccMailRecipients As RDORecipients = Nothing
        Dim rdoatt As RDOAttachment = Nothing
        Dim accOrder As RDOAccountOrderList = Nothing

        Try
            rdoSession = MAPIManager.RdoSession

            accounts = rdoSession.Accounts
            accOrder = accounts.GetOrder(rdoAccountCategory.acMail)

            ' Account collections are 1-based. The first account in the mail order list is
            ' preferred, and the first account overall is the fallback when no order is available.
            If Not accOrder Is Nothing AndAlso accOrder.Count > 0 Then
                account = accOrder(1)
            Else
                account = accounts(1)
            End If

            If (System.IO.Directory.Exists(folder_path) = False) Then
                System.IO.Directory.CreateDirectory(folder_path)
            End If

            If AddinModule.CurrentInstance.IsBackGroundCheckEnabled Then
                ' The alert item is created in the compliance folder whose IDs are held in
                ' MAPIManager.Context.
                alertFolder = rdoSession.GetFolderFromID(MAPIManager.Context.ComplianceFolderID, MAPIManager.Context.ComplianceStoreID)

                alertItems = alertFolder.Items

                mail = alertItems.Add(rdoItemType.olMailItem)
            Else
                AutoForward.sendByUser(folder_path, id, file_path, ComplianceAlert, alertType, isEmailSent, isFilterTriggerAlert)
                ' Exit Sub inside the Try still runs the Finally block, which releases the account
                ' objects acquired above.
                Exit Sub
            End If

            recips = mail.Recipients
            atts = mail.Attachments

            AutoForward.populateCompliancRDORecipientList(ComplianceAlert.forward_to, recips)

            ' The throw is caught below and logged, so an alert with no resolvable recipients is
            ' never sent.
            If (recips.Count = 0) Then
                Throw New Exception("No Recipients in Compliance Email")
            End If

            mail.Subject = ComplianceAlert.forward_subject

            ' An empty MessageType or "none" is reported as "na (Silently track)" with response
            ' "na". Otherwise both values are uppercased, so "warn" becomes "WARN".
            If ComplianceAlert.MessageType = String.Empty Or ComplianceAlert.MessageType = "none" Then
                alertLog = "na (Silently track)"
                usersselection = "na"
            Else
                alertLog = UCase(ComplianceAlert.MessageType)
                usersselection = UCase(ComplianceAlert.UserSelection)
            End If

            ' Filter-triggered alerts leave out the details block, so their body is just the
            ' initial and final forward text. isEmailSent appears in the body as "True" or
            ' "False".
            If Not isFilterTriggerAlert Then
                mailbody = "<p>Warning type: " & alertLog & "<br>" &
               "User response: " & usersselection & "<br>" &
               "User justification: " & ComplianceAlert.UserJustificationText & "<br>" &
               "Email sent: " & isEmailSent & "</p>"
            End If
            mail.HTMLBody = ComplianceAlert.initial_message_forward + mailbody + ComplianceAlert.final_message_forward

            mail.BodyFormat = Microsoft.Office.Interop.Outlook.OlBodyFormat.olFormatHTML

            ' MaliciousMailbox alerts use the current user's name as the reply address instead of
            ' the fixed support sender.
            If alertType = AlertType.MaliciousMailbox Then
                email_sender_address = Module1.UserName
            End If

            ' The chosen address goes into the reply recipients, not the To list, and ResolveAll
            ' resolves it before sending.
            ccMailRecipients = mail.ReplyRecipients
            ccMailRecipient = ccMailRecipients.Add(email_sender_address)
            ccMailRecipients.ResolveAll()

            ' The temp file is attached by value at position 1, with the GUID id as its display
            ' name.
            rdoatt = atts.Add(file_path, rdoAttachmentType.olByValue, 1, id)

            ' DeleteAfterSubmit keeps no sent copy after submission, and the explicit Account
            ' makes the mail go out through the account chosen above.
            mail.DeleteAfterSubmit = True
            mail.Account = account

            RDOHelper.AddEmailHeaders(mail, alertType)

            mail.Send()
            createLogEntry(Logging.LogEntryType.NormalMessage, String.Format("Sending Alert Email, Alert Type: {0}, IsFilterTrigger: {1}, Warning Type: {2}, Response: {3}, Justification: {4}, Email Sent: {5}",
                                                               alertType.ToString(), isFilterTriggerAlert, alertLog, usersselection, ComplianceAlert.UserJustificationText, isEmailSent), "", Nothing, "", "")
            ' After a filter-triggered alert, the add-in is messaged to start a send/receive.
            If isFilterTriggerAlert Then
                AddinModule.CurrentInstance.SendMessage(AddinModuleMessages.StartSendRecieve)
            End If

        Catch ex As Exception
            createLogEntry(Logging.LogEntryType.ErrorMessage, "general error", "", ex, "", "")
        Finally
            ' Each COM wrapper obtained above is released here whether sending succeeded, failed
            ' or was delegated. Unassigned ones are still Nothing and are skipped.
            If Not ccMailRecipients Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(ccMailRecipients)
                ccMailRecipients = Nothing
            End If

            If Not alertFolder Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(alertFolder)
                alertFolder = Nothing
            End If

            If Not alertItems Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(alertItems)
                alertItems = Nothing
            End If

            If Not recips Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(recips)
                recips = Nothing
            End If

            If Not atts Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(atts)
                atts = Nothing
            End If

            If Not rdoatt Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(rdoatt)
                rdoatt = Nothing
            End If

            If Not mail Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(mail)
                mail = Nothing
            End If

            If Not account Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(account)
                account = Nothing
            End If

            If Not accOrder Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(accOrder)
                accOrder = Nothing
            End If

            If Not accounts Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(accounts)
                accounts = Nothing
            End If

            If Not ccMailRecipient Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(ccMailRecipient)
                ccMailRecipient = Nothing
            End If

        End Try
    End Sub


    ''' <summary>
    ''' A path that does not exist is ignored, and a failed delete is logged, not thrown.
    ''' </summary>
    Public Sub deleteTempEmail(filepath As String)
        Try
            If File.Exists(filepath) Then
                File.Delete(filepath)
            End If
        Catch ex As Exception
            createLogEntry(Logging.LogEntryType.ErrorMessage, "An error while trying to delete a temporary file.", "", ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Deletes only the .msg files directly inside Folder. Each delete has its own Try, so one
    ''' locked file does not stop the rest, and a missing folder does nothing.
    ''' </summary>
    Public Sub clear_folder(Folder As String)


        'Make sure that it exists
        If Directory.Exists(Folder) Then

            For Each FileN As String In Directory.GetFiles(Folder, "*.msg")

                Try
                    If File.Exists(FileN) Then File.Delete(FileN)

                Catch ex As Exception
                    createLogEntry(Logging.LogEntryType.ErrorMessage, "An error while trying to clear the temporary folder.", "", ex, "", "")
                End Try

            Next


        End If 'Exists

    End Sub
End Module
