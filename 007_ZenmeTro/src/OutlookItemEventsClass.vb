' Tracks one Outlook mail item for the add-in. ConnectTo hooks the Outlook item events through the
' Add-in Express base class and the matching Redemption RDOMail events, and RemoveConnection
' detaches both. When a sent message or its "ts-status" custom property changes, the stored email
' status is read again and pushed to the module's explorers and inspectors. A sent message that is
' deleted, either directly or by a move into Deleted Items, is reported to the web service as
' deleted. The module's _deletedItemTracking field stops the same id from being reported twice in
' a row. Attachment add, attachment remove and close events feed the draft attachment tracking.
Imports AddinExpress.MSO
Imports Zenbetra.Api
Imports Zenbetra.Api.Model.Scribe.V1.Emails.Feedback
Imports Zenbetra.Api.Model.Scribe.V1.Emails.Status
Imports Zenbetra.Common.Extensions
Imports Zenbetra.Common.Logging
Imports Zenbetra.Common.Windows
Imports ElveNix
Imports Zenbetra.Mapi
Imports Zenbetra.Outlook.Filters

Partial Public Class OutlookItemEventsClass
    Inherits ADXOutlookItemEvents

    Dim _module As AddinModule = Nothing
    ''' <summary>
    ''' Holds the last status read by the modify or custom-property handler. Each of those events
    ''' overwrites it.
    ''' </summary>
    Dim _status As EmailStatus = Nothing
    ''' <summary>
    ''' Set by ConnectTo only when the Outlook item maps to an RDOMail, and cleared by
    ''' RemoveConnection. Handlers check it for Nothing before use.
    ''' </summary>
    Private _rdoItem As Redemption.RDOMail = Nothing

    Public Sub New(ByVal ADXModule As AddinExpress.MSO.ADXAddinModule)
        MyBase.New(ADXModule)
    End Sub

    Public ReadOnly Property RDOItem As Redemption.RDOMail
        Get
            Return Me._rdoItem
        End Get
    End Property

    ''' <summary>
    ''' Connects to the Outlook item and to its RDO message, whose modify, move and delete events
    ''' the handlers below take.
    ''' </summary>
    Public Shadows Function ConnectTo(ByVal anItem As Object, ByVal eventClassReleasesComObject As Boolean) As Boolean
        ' Any earlier RDO subscription is dropped first, so reconnecting this object to another
        ' item does not leave handlers on the old message.
        RemoveConnection()
        If Not MyBase.ConnectTo(anItem, eventClassReleasesComObject) Then Return False
        ' A non-mail item gives Nothing here. The call still returns True, with only the
        ' Outlook-side events connected.
        _rdoItem = TryCast(MAPIManager.RdoSession.GetRDOObjectFromOutlookObject(anItem), Redemption.RDOMail)
        If _rdoItem IsNot Nothing Then
            AddHandler _rdoItem.OnModified, AddressOf RDOItem_OnMessageModified
            AddHandler _rdoItem.OnMovedEx, AddressOf RDOItem_OnMovedEx
            AddHandler _rdoItem.OnDeleted, AddressOf RDOItem_OnDeleted
        End If
        Return True
    End Function

    ''' <summary>
    ''' Shadows hides the base method rather than overriding it, so RDO handlers are detached only
    ''' when callers hold this type, not the base type.
    ''' </summary>
    Public Shadows Sub RemoveConnection()
        If _rdoItem IsNot Nothing Then
            RemoveHandler _rdoItem.OnModified, AddressOf RDOItem_OnMessageModified
            RemoveHandler _rdoItem.OnMovedEx, AddressOf RDOItem_OnMovedEx
            RemoveHandler _rdoItem.OnDeleted, AddressOf RDOItem_OnDeleted
            _rdoItem = Nothing
        End If
        MyBase.RemoveConnection()
    End Sub

    Public ReadOnly Property OOItem As Microsoft.Office.Interop.Outlook.MailItem
        Get
            ' DirectCast throws when the connected item is not a MailItem, so callers use this
            ' only where a mail item is expected or the exception is caught.
            Return DirectCast(MyBase.ItemObj, Microsoft.Office.Interop.Outlook.MailItem)
        End Get
    End Property

    Public ReadOnly Property ADXModule As AddinModule
        Get
            Return DirectCast(MyBase.Module, AddinModule)
        End Get
    End Property


    Private Sub RDOItem_OnMessageModified()
        Dim outlookMessage As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Try
            createLogEntry(LogEntryType.Verbose, NameOf(RDOItem_OnMessageModified))
            outlookMessage = TryCast(ItemObj, Microsoft.Office.Interop.Outlook.MailItem)
            If outlookMessage Is Nothing Then
                createLogEntry(LogEntryType.Verbose, "MailItem is nothing")
                Return
            End If
            If RDOItem Is Nothing Then
                createLogEntry(LogEntryType.Verbose, "Item is nothing")
                Exit Sub
            End If

            ' Only sent messages carry a status worth showing, so modifications to drafts are
            ' ignored.
            If RDOItem.Sent Then
                _status = PersistenceFactory.Instance.GetPersistenceHelper(RDOItem).GetTsEmailStatus(RDOItem)
                ' A Nothing status is still passed on below, which the module treats as the case
                ' for hiding the form region.
                If _status Is Nothing Then
                    createLogEntry(LogEntryType.Verbose, "Email status is nothing. Hide the form region.")
                End If
                With ADXModule
                    ' The same status is applied by EntryID to every explorer and inspector
                    ' showing this message, so all open views stay consistent.
                    .ApplyDefenderToItemExplorers(outlookMessage.EntryID, _status)
                    .ApplyDefenderToItemInspectors(outlookMessage.EntryID, _status)
                End With
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "General error", "", ex)
        End Try
    End Sub


    Private Sub RDOItem_OnMovedEx(OldParentEntryId As String, NewParentEntryID As String)
        Dim targetFolder As Redemption.RDOFolder = Nothing
        Dim deletedFolder As Redemption.RDOFolder = Nothing

        Try
            createLogEntry(LogEntryType.Verbose, NameOf(RDOItem_OnMovedEx))

            ' The Redemption session resolves the new parent folder and the store's default
            ' Deleted Items folder independently.
            targetFolder = MAPIManager.RdoSession.GetFolderFromID(NewParentEntryID)
            deletedFolder = MAPIManager.RdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderDeletedItems)

            If targetFolder IsNot Nothing AndAlso deletedFolder IsNot Nothing Then
                ' The session's CompareEntryIDs is used because two entry IDs for the same folder
                ' need not be identical strings. A match means the move was a delete, handled by
                ' the same path as OnDeleted.
                If MAPIManager.RdoSession.CompareEntryIDs(targetFolder.EntryID, deletedFolder.EntryID) Then
                    RDOItem_OnDeleted()
                Else
                    createLogEntry(LogEntryType.Verbose, "An item was moved to an unknown folder. The <Deleted Items> folder wasn't detected.")
                End If
            Else
                createLogEntry(LogEntryType.Verbose, "Can't get an instance of the Outlook folder for detecting the target.")
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "An error while detecting the <Deleted Items> folder.", , ex)
        Finally
            ' Both folder references are released here whether or not the lookup succeeded, so no
            ' COM objects are kept alive by this handler.
            targetFolder.ReleaseComObject()
            deletedFolder.ReleaseComObject()
        End Try
    End Sub

    ''' <summary>
    ''' An attachment added to the draft: its text is scanned in the background while the user
    ''' writes, and the send check waits for the scan (AttachmentScanning).
    ''' </summary>
    Public Overrides Sub ProcessAttachmentAdd(ByVal Attachment As Object)
        ProcessAttachmentBackground(TryCast(Attachment, Microsoft.Office.Interop.Outlook.Attachment))
    End Sub

    Public Overrides Sub ProcessAttachmentRead(ByVal Attachment As Object)

    End Sub

    Public Overrides Sub ProcessBeforeAttachmentSave(ByVal Attachment As Object, ByVal E As AddinExpress.MSO.ADXCancelEventArgs)

    End Sub

    Public Overrides Sub ProcessBeforeCheckNames(ByVal E As AddinExpress.MSO.ADXCancelEventArgs)

    End Sub

    ''' <summary>
    ''' The closed draft's scanned attachments are dropped.
    ''' </summary>
    Public Overrides Sub ProcessClose(ByVal E As AddinExpress.MSO.ADXCancelEventArgs)
        AttachmentTracker_flushEmail(ItemObj)
    End Sub

    Public Overrides Sub ProcessCustomAction(ByVal Action As Object, ByVal Response As Object, ByVal E As AddinExpress.MSO.ADXCancelEventArgs)

    End Sub

    Public Overrides Sub ProcessCustomPropertyChange(ByVal Name As String)
        Dim outlookMessage As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Try
            createLogEntry(LogEntryType.Verbose, NameOf(ProcessCustomPropertyChange))
            ' Only changes to the "ts-status" property refresh the status. Other custom properties
            ' are ignored.
            If Name = "ts-status" Then
                outlookMessage = TryCast(ItemObj, Microsoft.Office.Interop.Outlook.MailItem)
                ' Unlike the modify handler, this path does not require the message to be sent,
                ' but it is gated on inbound checking being enabled and the debugging flag being
                ' off.
                If outlookMessage IsNot Nothing AndAlso Settings.HasInboundCheck AndAlso Not DebuggingFlags.NO_DEFENDER_CHECK Then
                    _status = PersistenceFactory.Instance.GetPersistenceHelper(outlookMessage).GetTsEmailStatus(outlookMessage)
                    If _status Is Nothing Then
                        createLogEntry(LogEntryType.Verbose, "Email status is nothing. Hide the form region.")
                    End If
                    With ADXModule
                        .ApplyDefenderToItemExplorers(outlookMessage.EntryID, _status)
                        .ApplyDefenderToItemInspectors(outlookMessage.EntryID, _status)
                    End With
                End If
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.Warning, "General error", "", ex)
        End Try
    End Sub

    Public Overrides Sub ProcessForward(ByVal Forward As Object, ByVal E As AddinExpress.MSO.ADXCancelEventArgs)

    End Sub

    Public Overrides Sub ProcessOpen(ByVal E As AddinExpress.MSO.ADXCancelEventArgs)

    End Sub

    Public Overrides Sub ProcessPropertyChange(ByVal Name As String)

    End Sub

    Public Overrides Sub ProcessRead()

    End Sub

    Public Overrides Sub ProcessReply(ByVal Response As Object, ByVal E As AddinExpress.MSO.ADXCancelEventArgs)
        Try
            createLogEntry(LogEntryType.Verbose, "user clicked reply")
            ' Response is the newly created reply item, and TryCast hands Nothing to getReplyData
            ' if it is not a mail item.
            getReplyData(TryCast(Response, Microsoft.Office.Interop.Outlook.MailItem))
        Catch ex As Exception
            ' Errors are logged as warnings and not rethrown, so the reply still opens in Outlook.
            createLogEntry(LogEntryType.Warning, "General error", ex:=ex)
        End Try
    End Sub

    Public Overrides Sub ProcessReplyAll(ByVal Response As Object, ByVal E As AddinExpress.MSO.ADXCancelEventArgs)
        Try
            createLogEntry(LogEntryType.Verbose, "user clicked reply all")
            getReplyData(TryCast(Response, Microsoft.Office.Interop.Outlook.MailItem))
        Catch ex As Exception
            createLogEntry(LogEntryType.Warning, "General error", ex:=ex)
        End Try
    End Sub

    Public Overrides Sub ProcessSend(ByVal E As AddinExpress.MSO.ADXCancelEventArgs)

    End Sub

    Public Overrides Sub ProcessWrite(ByVal E As AddinExpress.MSO.ADXCancelEventArgs)

    End Sub

    Public Overrides Sub ProcessAttachmentRemove(ByVal Attachment As Object)
        ' A removed attachment is passed to RemoveAttachment, or Nothing if the object is not an
        ' Outlook attachment.
        RemoveAttachment(TryCast(Attachment, Microsoft.Office.Interop.Outlook.Attachment))
    End Sub

    Public Overrides Sub ProcessBeforeAttachmentAdd(ByVal Attachment As Object, ByVal E As AddinExpress.MSO.ADXCancelEventArgs)

    End Sub

    Public Overrides Sub ProcessBeforeAttachmentPreview(ByVal Attachment As Object, ByVal E As AddinExpress.MSO.ADXCancelEventArgs)

    End Sub

    Public Overrides Sub ProcessBeforeAttachmentRead(ByVal Attachment As Object, ByVal E As AddinExpress.MSO.ADXCancelEventArgs)

    End Sub

    Public Overrides Sub ProcessBeforeAttachmentWriteToTempFile(ByVal Attachment As Object, ByVal E As AddinExpress.MSO.ADXCancelEventArgs)

    End Sub

    Public Overrides Sub ProcessUnload()

    End Sub

    Public Overrides Sub ProcessBeforeAutoSave(E As ADXCancelEventArgs)

    End Sub

    Public Overrides Sub ProcessBeforeRead()

    End Sub

    Public Overrides Sub ProcessAfterWrite()

    End Sub

    ''' <summary>
    ''' Async Sub returns control to Redemption at the first Await, so the event is not held up by
    ''' the web request.
    ''' </summary>
    Private Async Sub RDOItem_OnDeleted()
        Try
            ' The OnDeleted event deletes only the original item.
            ' But it has to delete the original and copies for a case of using the multi-accounting.
            createLogEntry(LogEntryType.Verbose, NameOf(RDOItem_OnDeleted))
            If RDOItem Is Nothing Then
                createLogEntry(LogEntryType.Verbose, "Item is nothing")
                Exit Sub
            End If
            ' Reporting happens only for sent items in the default store, outside forbidden
            ' folders, with inbound checking on and the debugging flag off. OOItem is cast here,
            ' so a non-mail item ends in the catch block.
            If RDOItem.Sent AndAlso Settings.HasInboundCheck AndAlso Not COMHelper.IsForbiddenFolder(OOItem) AndAlso RDOHelper.IsInDefaultStore(RDOItem) AndAlso Not DebuggingFlags.NO_DEFENDER_CHECK Then
                Dim persistenceHelper As IPersistence = PersistenceFactory.Instance.GetPersistenceHelper(RDOItem)
                Dim persistenceData As IPersistenceData = persistenceHelper.GetPersistedEmailData(RDOItem)
                Dim deletedEmailId As String = persistenceData.UniqueEmailId
                Dim deletedItemEntryId As String = persistenceData.EntryId
                ' An item without a persisted unique id gets one assigned now, and its EntryID is
                ' queued for re-upload, so the deletion feedback refers to an id the service can
                ' know.
                If String.IsNullOrWhiteSpace(deletedEmailId) Then
                    deletedEmailId = persistenceHelper.GetOrSetPersistedEmailData(RDOItem).UniqueEmailId
                    AddinModule.reuploadEmails(New List(Of String) From {deletedItemEntryId}, False, True)
                End If

                ' Handlers are detached before reporting, so further RDO events for this item do
                ' not reach this object.
                RemoveConnection()
                ' The last reported id is kept on the module instance. For example, if
                ' ProcessBeforeDelete already reported id X and this path then sees X, it stops
                ' here. A different id replaces X.
                If deletedEmailId = ADXModule.CurrentInstance._deletedItemTracking Then
                    createLogEntry(LogEntryType.Verbose, "Just deleted this item", deletedEmailId)
                    Exit Sub
                End If
                ADXModule.CurrentInstance._deletedItemTracking = deletedEmailId
                ' FeedbackValidator is passed to the web client for use on the response. The
                ' result is only logged, and a failed report is not retried here.
                Dim response = Await AddinModule.ZenbetraWebClient.SubmitUserEmailFeedbackAsync(UserName, deletedEmailId, EmailUpdateType.Deleted, AddressOf AddinModule.FeedbackValidator)
                If response.IsSuccessful Then
                    createLogEntry(LogEntryType.Info, "Reported email as deleted", deletedEmailId)
                Else
                    createLogEntry(LogEntryType.Error, "Failed to report email as deleted", deletedEmailId)
                End If
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "General error", "", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Item is the object being deleted. E is never set, so the deletion is not cancelled, and
    ''' Async Sub lets Outlook continue while the report is sent.
    ''' </summary>
    Public Overrides Async Sub ProcessBeforeDelete(ByVal Item As Object, ByVal E As AddinExpress.MSO.ADXCancelEventArgs)
        ' catching deleting an email
        Try
            Dim outlookMessage As Microsoft.Office.Interop.Outlook.MailItem
            createLogEntry(LogEntryType.Verbose, NameOf(ProcessBeforeDelete))
            outlookMessage = TryCast(Item, Microsoft.Office.Interop.Outlook.MailItem)
            ' The conditions match RDOItem_OnDeleted, except that the sent flag and
            ' forbidden-folder check come from the Outlook item passed in.
            If outlookMessage IsNot Nothing AndAlso Settings.HasInboundCheck AndAlso outlookMessage.Sent AndAlso Not COMHelper.IsForbiddenFolder(Item) _
            AndAlso RDOHelper.IsInDefaultStore(RDOItem) AndAlso Not DebuggingFlags.NO_DEFENDER_CHECK Then
                Dim persistenceHelper As IPersistence = PersistenceFactory.Instance.GetPersistenceHelper(outlookMessage)
                Dim persistenceData As IPersistenceData = persistenceHelper.GetPersistedEmailData(outlookMessage)
                Dim deletedEmailId As String = persistenceData.UniqueEmailId
                Dim deletedItemEntryId As String = persistenceData.EntryId
                ' Same rule as the RDO path: a missing unique id is created and the item is queued
                ' for re-upload before it is reported.
                If String.IsNullOrWhiteSpace(deletedEmailId) Then
                    deletedEmailId = persistenceHelper.GetOrSetPersistedEmailData(outlookMessage).UniqueEmailId
                    AddinModule.reuploadEmails(New List(Of String) From {deletedItemEntryId}, False, True)
                End If

                RemoveConnection()
                If deletedEmailId = ADXModule.CurrentInstance._deletedItemTracking Then
                    createLogEntry(LogEntryType.Verbose, "Just deleted this item", deletedEmailId)
                    Exit Sub
                End If
                ' Recording the id before the await means a second delete event for the same
                ' message, arriving while the request is pending, is skipped.
                ADXModule.CurrentInstance._deletedItemTracking = deletedEmailId
                Dim response = Await AddinModule.ZenbetraWebClient.SubmitUserEmailFeedbackAsync(UserName, deletedEmailId, EmailUpdateType.Deleted, AddressOf AddinModule.FeedbackValidator)
                If response.IsSuccessful Then
                    createLogEntry(LogEntryType.Info, "Reported email as deleted", deletedEmailId)
                Else
                    createLogEntry(LogEntryType.Error, "Failed to report email as deleted", deletedEmailId)
                End If
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "General error", ex:=ex)
        End Try
    End Sub
End Class
