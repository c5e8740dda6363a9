' Re-uploads emails to the service and provides commands that act on the single mail item selected
' in Outlook. reuploadEmails either hands the ids to the shared ClickedEmailUploadWorker queue, or
' walks them itself: it opens each message through MAPIManager's RDO session, extracts and
' processes its data, uploads the collected emails in batches of uploadLimit, and then queues the
' tracked ids for status polling. The show, save and set commands share one pattern. Each requires
' an open explorer and exactly one selected mail item, goes through a persistence helper to read
' or write that item's stored status, id or hash, and releases the COM objects it took in a
' Finally block. cleanTriggerActions reduces trigger actions to label alerts, HandleTriggerActions
' runs Module1's handler synchronously, and the closing properties expose the module's worker
' queues.
Imports System.Threading
Imports App.Metrics.Scheduling
Imports Zenbetra.API.Model.Scribe.V1.Emails.Status.Email
Imports OutlookError.constants
Imports Zenbetra.Common.Logging
Imports Redemption
Imports stdole
Imports adxmsobase
Imports Newtonsoft.Json
Imports Zenbetra.Agents
Imports Zenbetra.API.Model.Scribe.V1.Emails.Status
Imports System.IO
Imports Zenbetra.API.Model.Scribe.V1.Emails.Status.Label
Imports ElveNix.Windows.Utils
Imports System.Windows.Forms
Imports TelemetryHelper.TelemetryLogger
Imports System.Collections.Concurrent
Imports COMAddInDotNET45
Imports AddinExpress.MSO
Imports System.Runtime.InteropServices
Imports Zenbetra.MAPI
Imports ZenmeTroAPI

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

    ''' <summary>
    ''' Keeps only the LabelAlert actions of each filter trigger and removes every other action type
    ''' in place from the trigger lists. For example, a trigger with actions [LabelAlert, X,
    ''' LabelAlert] ends up with just the two LabelAlert entries. Any exception is logged and the
    ''' incoming status is returned, including the NullReferenceException raised when FilterTriggers
    ''' is Nothing. Removals made before the failure stay, since they act on the lists reachable
    ''' from status.
    ''' </summary>
    Public Shared Function cleanTriggerActions(status As Zenbetra.API.Model.Scribe.V1.Emails.Status.EmailStatus) As EmailStatus
        Dim temp_status As EmailStatus
        temp_status = status
        Try
            For Each ft In temp_status.FilterTriggers
                ' A trigger without an actions list has nothing to drop.
                If ft.TriggerActions Is Nothing Then Continue For
                ' Matches are gathered first and removed in a second pass, because changing a List
                ' while For Each enumerates it throws InvalidOperationException.
                Dim tmp_del As New List(Of TriggerAction)
                For Each ta In ft.TriggerActions
                    If ta.Action <> TriggerActionType.LabelAlert Then
                        tmp_del.Add(ta)
                    End If
                Next
                For Each ta In tmp_del
                    ft.TriggerActions.Remove(ta)
                Next
            Next
            Return (temp_status)
        Catch ex As Exception
            createLogEntry(LogEntryType.Info, "General error", "", ex, "", "")
            Return status
        End Try
    End Function

    ''' <summary>
    ''' Re-uploads the emails whose entry ids are given. shouldPoll decides whether tracked ids go
    ''' to TEmailStatusPoller after a successful upload. isManualUpload is passed through either to
    ''' the queued context or to Syncing.uploadEmails. Errors are logged, not raised: a failure on
    ''' one email skips only that email, and a failure elsewhere ends the call with a log entry.
    ''' </summary>
    Shared Sub reuploadEmails(emailsToReUpload As List(Of String), Optional shouldPoll As Boolean = True, Optional isManualUpload As Boolean = False)
        createLogEntry(LogEntryType.Info, "thread", Thread.CurrentThread.ManagedThreadId, Nothing, "", "")
        Dim emailsFound As New List(Of af.emailData)
        Dim badEmailsFound As New af.badEmails
        Dim new_results As New af
        Dim inboundIDs As New List(Of String)
        Dim tmp_row_count As Integer = 0
        Dim new_emails_found As New List(Of af.emailData)
        Dim id_unique_dict As New Dictionary(Of String, String)
        Try
            ' When the NO_SYNCING debugging flag is set, nothing is queued or uploaded and only a
            ' log entry is written.
            If DebuggingFlags.NO_SYNCING = False Then
                ' The queued path only enqueues one context per id and posts message ClickedEmailUploadItemQueued to the
                ' module. None of the steps below run on this path.
                If Settings.UseNewUploadQueuing Then
                    If emailsToReUpload.Count > 0 Then
                        For Each email In emailsToReUpload
                            Dim emailContext As EmailUploadMessageContext = New EmailUploadMessageContext(email, isManualUpload)
                            ClickedEmailUploadWorker.UploadQueue.Enqueue(emailContext)
                        Next
                        AddinModule.CurrentInstance.SendMessage(AddinModuleMessages.ClickedEmailUploadItemQueued)
                    Else
                        createLogEntry(LogEntryType.Info, "No emails to reupload", "", Nothing, "", "")
                    End If
                    Return
                End If

                ' The direct path shares the RDO session and the PrimaryStoreID field with the
                ' rest of the module. The ids collected in id_unique_dict between uploads are the
                ' ones later queued for polling.
                Dim rdoSession As RDOSession
                rdoSession = MAPIManager.RdoSession
                createLogEntry(LogEntryType.Info, "Skip Polling Setting Enabled", Settings.SkipPollerForUploads, Nothing, "", "")
                For Each email_id In emailsToReUpload
                    inboundIDs.Add(email_id)
                    Dim extracted_data As New temp_email_data
                    Dim rMail As RDOMail = Nothing
                    Dim processStatus As MailUploadStatus = MailUploadStatus.DenyUpload
                    Try
                        ' The counter rises before the lookup, so ids that later fail or are
                        ' skipped still count. Every 100th email logs and reports the remaining
                        ' count and sleeps cpu_long_wait, and every 3rd sleeps cpu_short_wait.
                        ' With 250 emails, row 100 reports 150/250 and row 200 reports 50/250. Row
                        ' 300 of a longer list passes both checks and sleeps twice.
                        tmp_row_count += 1
                        If tmp_row_count Mod 100 = 0 Then
                            createLogEntry(LogEntryType.Info, "row count", emailsToReUpload.Count - tmp_row_count & "/" & emailsToReUpload.Count, Nothing, "", "")
                            Syncing.update_progress(new_results, "mapitable", -1, -1, emailsToReUpload.Count - tmp_row_count, emailsToReUpload.Count, Nothing, Nothing)
                            Thread.Sleep(cpu_long_wait)
                        End If
                        If tmp_row_count Mod 3 = 0 Then
                            Thread.Sleep(cpu_short_wait)
                        End If

                        'Get the inbound item
                        Try
                            ' The lookup first uses the cached PrimaryStoreID. If that fails, the
                            ' field is set to String.Empty for this and every later call and the
                            ' lookup is retried. If the retry also fails, the email is skipped,
                            ' and the Finally below still runs with rMail Nothing.
                            rMail = rdoSession.GetMessageFromID(email_id, PrimaryStoreID)
                        Catch axs As Exception
                            createLogEntry(LogEntryType.Error, "Can't retrieve item, updating storeID", "", axs, "", "")

                            PrimaryStoreID = String.Empty
                            Try
                                rMail = rdoSession.GetMessageFromID(email_id, PrimaryStoreID)
                            Catch tryexceptexcept As Exception
                                createLogEntry(LogEntryType.Error, "Still can't retrieve item", "", tryexceptexcept, "", "")
                                Continue For
                            End Try
                        End Try

                        If Not DebuggingFlags.SYNC_NO_EXTRACT_DATA Then
                            ' With SYNC_NO_EXTRACT_DATA set, extracted_data stays the fresh
                            ' temp_email_data created at the top of the iteration, and later steps
                            ' read its default fields.
                            extracted_data = Syncing.extract_data(rMail, True)
                        Else
                            createLogEntry(LogEntryType.Info, "DebuggingFlags.SYNC_NO_EXTRACT_DATA", DebuggingFlags.SYNC_NO_EXTRACT_DATA, Nothing, "", "")
                        End If

                        ' While moreToSyncFlag is set, emails newer than Syncing.lastEmailSyncTime
                        ' are left out of this re-upload and logged as skipped.
                        If moreToSyncFlag AndAlso extracted_data.email_timestamp > Syncing.lastEmailSyncTime Then
                            createLogEntry(LogEntryType.Info, "Email ReUpload", $"Skipping {email_id} not reuploading emaill due to active sync and in future", Nothing, "", "")
                            Continue For
                        End If
                        If Not DebuggingFlags.SYNC_NO_PROCESS_DATA Then
                            ' If SYNC_NO_PROCESS_DATA skips this call, processStatus keeps its
                            ' DenyUpload default. With the inbound check enabled, the email is
                            ' then still marked resolved below.
                            processStatus = Syncing.process_email_data(extracted_data, emailsFound, badEmailsFound, Nothing, True)
                        Else
                            createLogEntry(LogEntryType.Info, "DebuggingFlags.SYNC_NO_PROCESS_DATA", DebuggingFlags.SYNC_NO_PROCESS_DATA, Nothing, "", "")
                        End If

                        ' Only AwaitingUpload and DenyUpload change anything here, and any other
                        ' status leaves the email untouched.
                        If Settings.HasInboundCheck AndAlso Not DebuggingFlags.NO_DEFENDER_CHECK Then
                            If processStatus = MailUploadStatus.AwaitingUpload Then
                                If Not Settings.SkipPollerForUploads Then
                                    ' AwaitingUpload emails are recorded in id_unique_dict for
                                    ' polling unless SkipPollerForUploads is on. DenyUpload emails
                                    ' get their resolved status set straight away.
                                    BackgroundWorkers.AddEmailStatusKey(rMail, id_unique_dict, extracted_data.entryID, extracted_data.email_unique_email_id)
                                End If
                            ElseIf processStatus = MailUploadStatus.DenyUpload Then
                                BackgroundWorkers.SetEmailResolvedStatus(rMail, extracted_data.email_unique_email_id)
                            End If
                        End If
                        extracted_data = Nothing
                    Catch failedbulk As Exception
                        createLogEntry(LogEntryType.Error, "looping emails", "", failedbulk, "", "")
                    Finally
                        ' Each message is released here, also after Continue For and after errors,
                        ' so RDO objects are not held across a long list.
                        If rMail IsNot Nothing Then
                            Marshal.ReleaseComObject(rMail)
                            rMail = Nothing
                        End If
                    End Try
                    ' Uploads mid-loop once emailsFound reaches uploadLimit. After a successful
                    ' upload with the inbound check active, the recorded ids are queued for
                    ' polling when shouldPoll is set. id_unique_dict is cleared either way, so no
                    ' id is queued by two batches. badEmailsFound is replaced only on success, so
                    ' after a failed upload its entries carry on into the next attempt.
                    If emailsFound.Count >= uploadLimit Then
                        createLogEntry(LogEntryType.Info, "emails to re-upload in loop", emailsFound.Count, Nothing, "", "")
                        If Syncing.uploadEmails(emailsFound, badEmailsFound, new_results, "reupload", isManualUpload) Then
                            If Settings.HasInboundCheck AndAlso Not DebuggingFlags.NO_DEFENDER_CHECK Then
                                If shouldPoll Then
                                    TEmailStatusPoller.AddRangeToQueue(id_unique_dict, 5000)
                                End If
                                id_unique_dict.Clear()
                                inboundIDs.Clear()
                            End If
                            badEmailsFound = New af.badEmails
                        End If
                    End If
                Next
                ' Uploads what remains after the loop, under the same polling and clearing rules
                ' as the mid-loop batch. badEmailsFound is replaced afterwards whatever the upload
                ' returned.
                createLogEntry(LogEntryType.Info, "emails to re-upload", emailsFound.Count, Nothing, "", "")
                If Syncing.uploadEmails(emailsFound, badEmailsFound, new_results, "reupload", isManualUpload) Then
                    If Settings.HasInboundCheck AndAlso Not DebuggingFlags.NO_DEFENDER_CHECK Then
                        If shouldPoll Then
                            TEmailStatusPoller.AddRangeToQueue(id_unique_dict, 5000)
                        End If
                        id_unique_dict.Clear()
                        inboundIDs.Clear()
                    End If
                End If
                badEmailsFound = New af.badEmails
            Else
                createLogEntry(LogEntryType.Info, "DebuggingFlags.NO_SYNCING", DebuggingFlags.NO_SYNCING, Nothing, "", "")
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.Info, "General error", "", ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Runs Module1.HandleTriggerActions on a thread-pool task and blocks the calling thread on
    ''' Result until it finishes. An exception thrown by the handler reaches the caller wrapped in
    ''' an AggregateException.
    ''' </summary>
    Public Shared Function HandleTriggerActions(triggerActions As IList(Of TriggerAction), item As RDOMail, Optional isManual As Boolean = False) As IList(Of TriggerAction)
        createLogEntry(LogEntryType.Trace, "HandleTriggerActions Sync", "", Nothing, "", "")
        Return Task.Run(Of IList(Of TriggerAction))(Function() Module1.HandleTriggerActions(triggerActions, item, isManual)).Result
    End Function

    ''' <summary>
    ''' Shows the stored status of the single selected mail item as indented JSON in a
    ''' RuleWarningMsgBox dialog. Missing explorers, bad selections and exceptions while reading are
    ''' reported in a message box, not raised.
    ''' </summary>
    Sub showItemStatus()
        Dim selection As Microsoft.Office.Interop.Outlook.Selection = Nothing
        Dim explorer As Microsoft.Office.Interop.Outlook._Explorer = Nothing
        Dim oMailItem As Object = Nothing

        Try
            If COMHelper.GetExplorersCount() > 0 Then
                explorer = Module1.explorer
                Try
                    ' Reading Selection can throw when the view has none. The method then exits,
                    ' and the Finally still runs with nothing to release.
                    selection = explorer.Selection
                Catch e As Exception
                    ZenbetraMessageBox("No selection exists on the view.", MsgBoxStyle.OkOnly, "Zenbetra")
                    Exit Sub
                End Try

                ' Only exactly one selected item is handled; both zero and several items give the
                ' same message.
                If selection.Count = 1 Then
                    oMailItem = selection.Item(1)
                    If TypeOf oMailItem Is Microsoft.Office.Interop.Outlook._MailItem Then
                        Dim emailStatus As Zenbetra.API.Model.Scribe.V1.Emails.Status.EmailStatus
                        Dim persistence As IPersistence = PersistenceFactory.Instance.GetPersistenceHelper(oMailItem)
                        emailStatus = persistence.GetTsEmailStatus(oMailItem)
                        If emailStatus IsNot Nothing Then
                            Dim jsonStr As String = JsonConvert.SerializeObject(emailStatus, Formatting.Indented)
                            Dim rswm = New RuleWarningMsgBox(jsonStr, String.Empty, "Block", "Status", False, False, False)
                            rswm.ShowDialog()
                        Else
                            ZenbetraMessageBox("This email does not have any status yet.", MsgBoxStyle.OkOnly, "Zenbetra")
                        End If
                    Else
                        ZenbetraMessageBox("This item is not a supported mailItem type.", MsgBoxStyle.OkOnly, "Zenbetra")
                    End If
                Else
                    ZenbetraMessageBox("Unable to retrieve status, you must select a single item.", MsgBoxStyle.OkOnly, "Zenbetra")
                End If
            Else
                ZenbetraMessageBox("There are no explorer windows open.", MsgBoxStyle.OkOnly, "Zenbetra")
            End If
        Catch ex As Exception
            ZenbetraMessageBox(ex.Message, MsgBoxStyle.OkOnly, "Zenbetra")
        Finally
            ' Only the item and the selection are released. explorer is the shared
            ' Module1.explorer and is left alone.
            If oMailItem IsNot Nothing Then
                Marshal.ReleaseComObject(oMailItem)
                oMailItem = Nothing
            End If

            If selection IsNot Nothing Then
                Marshal.ReleaseComObject(selection)
                selection = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same selection checks as showItemStatus, then shows the TsEmailId from the item's
    ''' persisted email data. If reading the persisted data throws, the Catch shows the exception
    ''' text instead.
    ''' </summary>
    Sub showEmailId()
        Dim selection As Microsoft.Office.Interop.Outlook.Selection = Nothing
        Dim explorer As Microsoft.Office.Interop.Outlook._Explorer = Nothing
        Dim oMailItem As Object = Nothing

        Try
            If COMHelper.GetExplorersCount() > 0 Then
                explorer = Module1.explorer
                Try
                    selection = explorer.Selection
                Catch e As Exception
                    ZenbetraMessageBox("No selection exists on the view.", MsgBoxStyle.OkOnly, "Zenbetra")
                    Exit Sub
                End Try

                If selection.Count = 1 Then
                    oMailItem = selection.Item(1)
                    If TypeOf oMailItem Is Microsoft.Office.Interop.Outlook._MailItem Then
                        Dim emailId As String
                        Dim persistence As IPersistence = PersistenceFactory.Instance.GetPersistenceHelper(oMailItem)
                        emailId = persistence.GetPersistedEmailData(oMailItem).TsEmailId
                        If emailId IsNot Nothing Then
                            ZenbetraMessageBox("Email Id: " + emailId, MsgBoxStyle.OkOnly, "Zenbetra")
                        Else
                            ZenbetraMessageBox("This email does not have any email id yet.", MsgBoxStyle.OkOnly, "Zenbetra")
                        End If
                    Else
                        ZenbetraMessageBox("This item is not a supported mailItem type.", MsgBoxStyle.OkOnly, "Zenbetra")
                    End If
                Else
                    ZenbetraMessageBox("Unable to retrieve email id, you must select a single item.", MsgBoxStyle.OkOnly, "Zenbetra")
                End If
            Else
                ZenbetraMessageBox("There are no explorer windows open.", MsgBoxStyle.OkOnly, "Zenbetra")
            End If
        Catch ex As Exception
            ZenbetraMessageBox(ex.Message, MsgBoxStyle.OkOnly, "Zenbetra")
        Finally
            If oMailItem IsNot Nothing Then
                Marshal.ReleaseComObject(oMailItem)
                oMailItem = Nothing
            End If

            If selection IsNot Nothing Then
                Marshal.ReleaseComObject(selection)
                selection = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same flow as showEmailId, but shows the persisted EmailHash.
    ''' </summary>
    Public Sub ShowEmailHash()
        Dim selection As Microsoft.Office.Interop.Outlook.Selection = Nothing
        Dim explorer As Microsoft.Office.Interop.Outlook._Explorer = Nothing
        Dim oMailItem As Object = Nothing

        Try
            If COMHelper.GetExplorersCount() > 0 Then
                explorer = Module1.explorer
                Try
                    selection = explorer.Selection
                Catch e As Exception
                    ZenbetraMessageBox("No selection exists on the view.", MsgBoxStyle.OkOnly, "Zenbetra")
                    Exit Sub
                End Try

                If selection.Count = 1 Then
                    oMailItem = selection.Item(1)
                    If TypeOf oMailItem Is Microsoft.Office.Interop.Outlook._MailItem Then
                        Dim emailHash As String
                        Dim persistence As IPersistence = PersistenceFactory.Instance.GetPersistenceHelper(oMailItem)
                        emailHash = persistence.GetPersistedEmailData(oMailItem).EmailHash
                        If emailHash IsNot Nothing Then
                            ZenbetraMessageBox("Email Hash: " + emailHash, MsgBoxStyle.OkOnly, "Zenbetra")
                        Else
                            ZenbetraMessageBox("This email does not have any email hash yet.", MsgBoxStyle.OkOnly, "Zenbetra")
                        End If
                    Else
                        ZenbetraMessageBox("This item is not a supported mailItem type.", MsgBoxStyle.OkOnly, "Zenbetra")
                    End If
                Else
                    ZenbetraMessageBox("Unable to retrieve email id, you must select a single item.", MsgBoxStyle.OkOnly, "Zenbetra")
                End If
            Else
                ZenbetraMessageBox("There are no explorer windows open.", MsgBoxStyle.OkOnly, "Zenbetra")
            End If
        Catch ex As Exception
            ZenbetraMessageBox(ex.Message, MsgBoxStyle.OkOnly, "Zenbetra")
        Finally
            If oMailItem IsNot Nothing Then
                Marshal.ReleaseComObject(oMailItem)
                oMailItem = Nothing
            End If

            If selection IsNot Nothing Then
                Marshal.ReleaseComObject(selection)
                selection = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes the selected item's stored status as indented JSON to UserFolderPath, naming the file
    ''' after the item's UniqueEmailId. For example, an item with UniqueEmailId abc is written to
    ''' UserFolderPath\abc.json. File.WriteAllText replaces any earlier file of that name, so saving
    ''' the same email twice keeps only the latest status.
    ''' </summary>
    Sub saveItemStatus()
        Dim selection As Microsoft.Office.Interop.Outlook.Selection = Nothing
        Dim explorer As Microsoft.Office.Interop.Outlook._Explorer = Nothing
        Dim oMailItem As Object = Nothing

        Try
            If COMHelper.GetExplorersCount() > 0 Then
                explorer = Module1.explorer
                Try
                    selection = explorer.Selection
                Catch e As Exception
                    ZenbetraMessageBox("No selection exists on the view.", MsgBoxStyle.OkOnly, "Zenbetra")
                    Exit Sub
                End Try

                If selection.Count = 1 Then
                    oMailItem = selection.Item(1)
                    If TypeOf oMailItem Is Microsoft.Office.Interop.Outlook._MailItem Then
                        Dim emailStatus As Zenbetra.API.Model.Scribe.V1.Emails.Status.EmailStatus
                        ' A persistence helper is fetched once for the status and again for the
                        ' unique id, both for the same oMailItem.
                        emailStatus = PersistenceFactory.Instance.GetPersistenceHelper(oMailItem).GetTsEmailStatus(oMailItem)
                        If emailStatus IsNot Nothing Then
                            Dim id_unique As String = PersistenceFactory.Instance.GetPersistenceHelper(oMailItem).GetPersistedEmailData(oMailItem).UniqueEmailId
                            Dim jsonStr As String = JsonConvert.SerializeObject(emailStatus, Formatting.Indented)
                            Dim path As String = String.Format("{0}\{1}.json", UserFolderPath, id_unique)
                            File.WriteAllText(path, jsonStr)
                            ZenbetraMessageBox($"Status saved to {path}", MsgBoxStyle.OkOnly, "Zenbetra")
                        Else
                            ZenbetraMessageBox("This email does not have any status yet.", MsgBoxStyle.OkOnly, "Zenbetra")
                        End If
                    Else
                        ZenbetraMessageBox("This item is not a supported mailItem type.", MsgBoxStyle.OkOnly, "Zenbetra")
                    End If
                Else
                    ZenbetraMessageBox("Unable to retrieve status, you must select a single item.", MsgBoxStyle.OkOnly, "Zenbetra")
                End If
            Else
                ZenbetraMessageBox("There are no explorer windows open.", MsgBoxStyle.OkOnly, "Zenbetra")
            End If
        Catch ex As Exception
            ZenbetraMessageBox(ex.Message, MsgBoxStyle.OkOnly, "Zenbetra")
        Finally
            If oMailItem IsNot Nothing Then
                Marshal.ReleaseComObject(oMailItem)
                oMailItem = Nothing
            End If

            If selection IsNot Nothing Then
                Marshal.ReleaseComObject(selection)
                selection = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' With clear set, deletes the selected item's stored status; otherwise it asks for a JSON file
    ''' and stores the EmailStatus read from it. Unlike the read-only commands, it works through the
    ''' RDOMail that wraps the Outlook item. That RDOMail is released in Finally together with the
    ''' item and the selection.
    ''' </summary>
    Sub setItemStatus(Optional clear As Boolean = False)
        Dim selection As Microsoft.Office.Interop.Outlook.Selection = Nothing
        Dim explorer As Microsoft.Office.Interop.Outlook._Explorer = Nothing
        Dim oMailItem As Object = Nothing
        Dim elem_id As String = String.Empty
        Dim path As String = String.Empty
        Dim rmail As RDOMail = Nothing
        Try
            If COMHelper.GetExplorersCount() > 0 Then
                explorer = Module1.explorer
                Try
                    selection = explorer.Selection
                Catch e As Exception
                    ZenbetraMessageBox("No selection exists on the view.", MsgBoxStyle.OkOnly, "Zenbetra")
                    Exit Sub
                End Try

                If selection.Count = 1 Then
                    oMailItem = selection.Item(1)
                    If TypeOf oMailItem Is Microsoft.Office.Interop.Outlook._MailItem Then
                        Dim emailStatus As Zenbetra.API.Model.Scribe.V1.Emails.Status.EmailStatus
                        rmail = MAPIManager.RdoSession.GetRDOObjectFromOutlookObject(oMailItem)
                        Dim persistence As IPersistence = PersistenceFactory.Instance.GetPersistenceHelper(rmail)
                        If clear Then
                            persistence.DeleteTsEmailStatus(rmail)
                        Else
                            ' Cancelling the dialog returns without changes. The Return still
                            ' passes through Finally, so the COM objects are released.
                            Using dlg = New OpenFileDialog()
                                If dlg.ShowDialog() <> DialogResult.OK Then
                                    Return
                                Else
                                    path = dlg.FileName
                                End If
                            End Using
                            ' Malformed JSON makes DeserializeObject throw, and the error text is
                            ' shown. A file holding only null deserializes to Nothing, which is
                            ' passed to AddTsEmailStatus as is.
                            emailStatus = JsonConvert.DeserializeObject(Of Zenbetra.API.Model.Scribe.V1.Emails.Status.EmailStatus)(My.Computer.FileSystem.ReadAllText(path))
                            persistence.AddTsEmailStatus(rmail, emailStatus)
                        End If
                    Else
                        ZenbetraMessageBox("This item is not a supported mailItem type.", MsgBoxStyle.OkOnly, "Zenbetra")
                    End If
                Else
                    ZenbetraMessageBox("Unable to retrieve status, you must select a single item.", MsgBoxStyle.OkOnly, "Zenbetra")
                End If
            Else
                ZenbetraMessageBox("There are no explorer windows open.", MsgBoxStyle.OkOnly, "Zenbetra")
            End If
        Catch ex As Exception
            ZenbetraMessageBox(ex.Message, MsgBoxStyle.OkOnly, "Zenbetra")
        Finally
            If oMailItem IsNot Nothing Then
                Marshal.ReleaseComObject(oMailItem)
                oMailItem = Nothing
            End If
            If rmail IsNot Nothing Then
                Marshal.ReleaseComObject(rmail)
                rmail = Nothing
            End If
            If selection IsNot Nothing Then
                Marshal.ReleaseComObject(selection)
                selection = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the module's defender update queue field as it stands; this property never creates
    ''' it.
    ''' </summary>
    ReadOnly Property DefenderQueue As ConcurrentQueue(Of DefenderNotificationContext)
        Get
            Return _defenderUpdatesCQ
        End Get
    End Property

    ''' <summary>
    ''' Returns the deleted-items queue field in the same way, without creating it.
    ''' </summary>
    ReadOnly Property DeletionQueue As ConcurrentQueue(Of DeletedItemsMessageContext)
        Get
            Return _deletedItemsCQ
        End Get
    End Property

    ''' <summary>
    ''' Creates the worker, passing True, on the first read and returns that same instance on later
    ''' reads.
    ''' </summary>
    ReadOnly Property SendReceiveEmailUploadWorker As SendReceiveEmailWorker
        Get
            If sendReceiveEmailUploadCQ Is Nothing Then
                sendReceiveEmailUploadCQ = New SendReceiveEmailWorker(True)
            End If
            Return sendReceiveEmailUploadCQ
        End Get
    End Property

    ''' <summary>
    ''' Shared access to the worker whose UploadQueue receives the contexts enqueued by the queued
    ''' path of reuploadEmails. It returns clickedEmailUploadCQ.Value.
    ''' </summary>
    Public Shared ReadOnly Property ClickedEmailUploadWorker As ClickedEmailWorker
        Get
            Return clickedEmailUploadCQ.Value
        End Get
    End Property

End Class
