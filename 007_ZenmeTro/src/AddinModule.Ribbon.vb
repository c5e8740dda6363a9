' Ribbon, backstage and form-region handlers for the Outlook add-in module. They cover the custom
' Exit command, the sandbox-sending checkbox, the Report and Delete button, and the
' Visible/Enabled callbacks that show or hide the report controls. They also track which windows
' have backstage open and decide whether, and with what status, the warning form region appears on
' a mail window. The handlers share module fields such as _backstageOpen, storedUniqueEmailId,
' storedTSMessageID and primaryAccountStoreEntryID. Each handler that fetches Outlook or
' Redemption COM objects releases the ones it holds in a Finally block, so an early Return or an
' exception still frees them.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Threading
Imports System.Runtime.InteropServices
Imports AddinExpress.MSO
Imports AddinExpress.OL
Imports System.Windows
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.MSForms
Imports Microsoft.Office.Interop.Outlook
Imports RDO = Redemption
Imports Zenbetra.API.Model.Scribe.V1.Emails.Body
Imports Zenbetra.API.Model.Scribe.V1.Emails.Status
Imports Zenbetra.Common
Imports Zenbetra.Common.Windows
Imports Zenbetra.LDAP
Imports Zenbetra.Outlook.Objects
Imports Zenbetra.Outlook.Utils
Imports Zenbetra.Outlook.DB
Imports System.Threading.Tasks
Imports Zenbetra.MAPI
Imports System.Net.Http
Imports Zenbetra.API
Imports Zenbetra.Common.Logging
Imports Zenbetra.Outlook.Utils.DefenderHelper
Imports Zenbetra.Common.Extensions

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

    ''' <summary>
    ''' Handles the custom backstage Exit command. It quits Outlook directly unless the background
    ''' check finds items in hidden folders, in which case the message box helper decides whether
    ''' the quit goes ahead.
    ''' </summary>
    Private Sub AdxBackstageFastCommandButtonCustomExit_OnClick(ByVal sender As Object, ByVal control As IRibbonControl) Handles AdxBackstageFastCommandButtonCustomExit.OnClick
        Try
            ' Monitor locks are re-entrant, so this check is needed to stop a nested click on the
            ' same thread from re-entering the exit logic while it already holds the UI lock.
            If Monitor.IsEntered(WindowsAPIManager.UIContext.SyncObject) Then
                Return
            End If

            ' TryEnter does not block, so a click that arrives while another thread holds the UI
            ' lock is ignored rather than queued.
            If Monitor.TryEnter(WindowsAPIManager.UIContext.SyncObject) Then
                Try
                    Try
                        ' Quit only runs on the second branch when ShowMessageBoxBeforeClosing
                        ' returns False. A True result leaves Outlook open.
                        If IsBackGroundCheckEnabled AndAlso COMHelper.AreAnyItemsInHiddenFolders(OutlookApp) Then
                            If Not COMHelper.ShowMessageBoxBeforeClosing(OutlookApp) Then
                                OutlookApp.Quit()
                            End If
                        Else
                            OutlookApp.Quit()
                        End If
                    Catch ex As System.Exception
                        createLogEntry(LogEntryType.Error, "BackstageFastCommandButtonCustomExit", "", ex, "", "")
                    End Try
                Finally
                    ' The lock is released only if this thread still holds it, which keeps
                    ' Monitor.Exit from throwing SynchronizationLockException.
                    If Monitor.IsEntered(WindowsAPIManager.UIContext.SyncObject) Then
                        Monitor.Exit(WindowsAPIManager.UIContext.SyncObject)
                    End If
                End Try
            End If

        Catch ex As System.Exception
            createLogEntry(LogEntryType.ApplicationError, "General error", "", ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Flips the module flag on every click rather than copying the pressed argument, so the flag
    ''' matches the checkbox only while both start out in the same state.
    ''' </summary>
    Private Sub EnableSendingCbx_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles EnableSendingCbx.OnClick
        enableSendingSandbox = Not enableSendingSandbox
    End Sub

    ''' <summary>
    ''' Handles Report and Delete from both the reading inspector and the explorer. After the user
    ''' confirms, it starts the feedback report in the background and closes the item. It then
    ''' queues either an alert email or a direct delete on the thread pool. The context is an
    ''' Inspector or an Explorer, never both, so at most one of the two branches below runs.
    ''' </summary>
    Private Sub AdxInspectorRibbonButtonMalicious_OnClick(ByVal sender As System.Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) _
    Handles AdxRibbonReportDeleteInspectorButton.OnClick, AdxRibbonReportDeleteExplorerButton.OnClick

        ' When the debugging flag is set, the button does nothing except log.
        If Not DebuggingFlags.NO_DEFENDER_CHECK Then

            Dim InspectorObj As Inspector = Nothing
            Dim ExplorerObj As Explorer = Nothing

            Dim contextItem As Object = Nothing
            Dim item As Object = Nothing
            Dim mailItem As MailItem = Nothing
            Dim selection As Selection = Nothing
            Dim store As RDO.RDOStore = Nothing
            Try

                contextItem = control.Context
                createLogEntry(LogEntryType.Info, "The 'Report and Delete' ribbon button was clicked", "", Nothing, "", "")

                ' The confirmation text is RTF, and the OK button is styled as the negative
                ' (destructive) choice while Cancel gets the primary style.
                Dim confirmationResult As MessageBoxResult = CType(Helper.DisplayConfirmationMessage($"\rtf1 \ansi \deff0 Are you sure you want to report and delete this email?\line Once an email is deleted, it cannot be undone.",
                                                                                              MessageBoxButton.OKCancel, "Report and Delete", Zenbetra.Outlook.WPF.Enums.ButtonStyleEnum.Negative,
                                                                                              "Cancel", Zenbetra.Outlook.WPF.Enums.ButtonStyleEnum.Primary), MessageBoxResult)
                createLogEntry(LogEntryType.Info, $"'Report and Delete' confirmationResult={confirmationResult}", "", Nothing, "", "")

                ' Any result other than OK, including closing the dialog, aborts. Because the
                ' Return sits inside the Try, the Finally block still releases contextItem.
                If Not confirmationResult = MessageBoxResult.OK Then
                    Return
                End If

                ' Inspector case: the item open in its own window is reported.
                InspectorObj = TryCast(contextItem, Inspector)

                If InspectorObj IsNot Nothing Then

                    item = InspectorObj.CurrentItem
                    mailItem = TryCast(item, MailItem)

                    ' Only sent (received or delivered) mail can be reported. Drafts and non-mail
                    ' items fall through to the unsupported-item message.
                    If mailItem IsNot Nothing _
                    AndAlso mailItem.Sent Then

                        Dim defenderActions = New DefenderActions()

                        ' Items outside the primary account's store are rejected before anything
                        ' is persisted or sent.
                        If Not COMHelper.isPrimaryAccountFolder(mailItem, primaryAccountStoreEntryID) Then
                            ZenbetraMessageBox("You are using a non-primary mailbox. Only emails sent to your primary mailbox can be reported.", MsgBoxStyle.OkOnly, "Zenbetra Warning")
                            Return
                        End If

                        ' The persisted data supplies the unique email id the backend report is
                        ' keyed on.
                        Dim persistenceHelper As IPersistence = PersistenceFactory.Instance.GetPersistenceHelper(mailItem)
                        Dim persistenceData As IPersistenceData = persistenceHelper.GetPersistedEmailData(mailItem)
                        defenderActions.UniqueEmailId = persistenceData.UniqueEmailId

                        Dim entryId As String = persistenceData.EntryId
                        ' When the item has an entry id but no unique id yet,
                        ' GetOrSetPersistedEmailData assigns one. The email is then re-uploaded so
                        ' the backend knows the new id before the report refers to it.
                        If String.IsNullOrWhiteSpace(defenderActions.UniqueEmailId) Then
                            If Not String.IsNullOrWhiteSpace(entryId) Then
                                defenderActions.UniqueEmailId = persistenceHelper.GetOrSetPersistedEmailData(mailItem, False).UniqueEmailId
                                reuploadEmails(New List(Of String) From {entryId}, False, True)
                            End If
                        End If
                        ' FeedbackValidator decides whether the report's HTTP response counts as
                        ' success. A 400 with code EMAIL_NOT_FOUND is accepted too.
                        defenderActions.ValidationFunction = AddressOf AddInModule.FeedbackValidator

                        ' The report is started without awaiting, so the UI thread continues while
                        ' the request runs on the thread pool.
                        Task.Run(AddressOf defenderActions.ReportFeedback)

                        ' Saving on close is tried first. If Outlook refuses, the window is closed
                        ' discarding changes so the item is not left open while it is sent or
                        ' deleted.
                        Try
                            mailItem.Close(OlInspectorClose.olSave)
                        Catch ex As System.Exception
                            createLogEntry(LogEntryType.ApplicationError, "Can't close an inspector window saving changes.", "", ex, "", "")
                            mailItem.Close(OlInspectorClose.olDiscard)
                        End Try

                        ' The Redemption wrapper supplies the message and store entry ids that the
                        ' queued DoSendEmail or DoDeleteEmail work uses to find the item again.
                        Dim redemptionMail As RDO.RDOMail = CType(MAPIManager.RdoSession.GetRDOObjectFromOutlookObject(mailItem), RDO.RDOMail)

                        defenderActions.EmailEntryId = redemptionMail.EntryID
                        store = redemptionMail.Store
                        defenderActions.StoreEntryId = store.EntryID

                        Dim noMailToSend As Boolean = False

                        ' An alert mailbox with at least one To recipient leads to DoSendEmail
                        ' being queued, and no delete is queued here. A missing mailbox or an
                        ' empty recipient list sets noMailToSend instead.
                        If Settings.MailiciousMailboxAlert IsNot Nothing Then
                            If Settings.MailiciousMailboxAlert.To IsNot Nothing AndAlso Settings.MailiciousMailboxAlert.To.Count > 0 Then
                                ThreadPool.QueueUserWorkItem(AddressOf defenderActions.DoSendEmail)
                            Else
                                createLogEntry(LogEntryType.ApplicationError, "no recipients for malicious mailbox configured", "", Nothing, "", "")
                                noMailToSend = True
                            End If
                        Else
                            createLogEntry(LogEntryType.ApplicationError, "no malicious mailbox configured", "", Nothing, "", "")
                            noMailToSend = True
                        End If

                        ' if neither a user rule nor a transport rule will deliver the email to the malicious mailbox we need still to delete the item
                        If noMailToSend Then
                            createLogEntry(LogEntryType.ApplicationError, "deleting email - no compliance email sent", "", Nothing, "", "")
                            ThreadPool.QueueUserWorkItem(AddressOf defenderActions.DoDeleteEmail)
                        End If

                    Else
                        createLogEntry(LogEntryType.Error, "Email is nothing or not yet sent", "", Nothing, "", "")
                        CurrentInstance.SendMessage(AddinModuleMessages.ShowUnsupportedItemMessage)
                    End If

                End If

                ' Explorer case: the first selected item is reported. Any further selections are
                ' ignored.
                ExplorerObj = TryCast(contextItem, Explorer)

                If ExplorerObj IsNot Nothing Then

                    selection = ExplorerObj.Selection

                    ' An empty selection skips the whole branch silently, with no message shown.
                    If selection.Count > 0 Then

                        ' Selection is 1-based in the Outlook object model, so index 1 is the
                        ' first selected item.
                        item = selection(1)
                        mailItem = TryCast(item, MailItem)

                        If mailItem IsNot Nothing _
                        AndAlso mailItem.Sent Then

                            ' The steps below repeat the inspector branch for the selected item:
                            ' primary-store check, unique id recovery, background report, close,
                            ' then queue send or delete.
                            Dim defenderActions = New DefenderActions()

                            If Not COMHelper.isPrimaryAccountFolder(mailItem, primaryAccountStoreEntryID) Then
                                ZenbetraMessageBox("You are using a non-primary mailbox. Only emails sent to your primary mailbox can be reported.", MsgBoxStyle.OkOnly, "Zenbetra Warning")
                                Return
                            End If

                            Dim persistenceHelper As IPersistence = PersistenceFactory.Instance.GetPersistenceHelper(mailItem)
                            Dim persistenceData As IPersistenceData = persistenceHelper.GetPersistedEmailData(mailItem)
                            defenderActions.UniqueEmailId = persistenceData.UniqueEmailId

                            Dim entryId As String = persistenceData.EntryId
                            If String.IsNullOrWhiteSpace(defenderActions.UniqueEmailId) Then
                                If Not String.IsNullOrWhiteSpace(entryId) Then
                                    defenderActions.UniqueEmailId = persistenceHelper.GetOrSetPersistedEmailData(mailItem, False).UniqueEmailId
                                    reuploadEmails(New List(Of String) From {entryId}, False, True)
                                End If
                            End If
                            defenderActions.ValidationFunction = AddressOf AddInModule.FeedbackValidator

                            Task.Run(AddressOf defenderActions.ReportFeedback)

                            Try
                                mailItem.Close(OlInspectorClose.olSave)
                            Catch ex As System.Exception
                                createLogEntry(LogEntryType.ApplicationError, "Can't close an item saving changes.", "", ex, "", "")
                                mailItem.Close(OlInspectorClose.olDiscard)
                            End Try

                            ' At this point Outlook can crash (COMException) while working with the mailItem variable (releasing COM wrapper?)
                            Dim redemptionMail As RDO.RDOMail = CType(MAPIManager.RdoSession.GetRDOObjectFromOutlookObject(mailItem), RDO.RDOMail)

                            defenderActions.EmailEntryId = redemptionMail.EntryID
                            store = redemptionMail.Store
                            defenderActions.StoreEntryId = store.EntryID

                            Dim noMailToSend As Boolean = False

                            If Settings.MailiciousMailboxAlert IsNot Nothing Then
                                If Settings.MailiciousMailboxAlert.To IsNot Nothing AndAlso Settings.MailiciousMailboxAlert.To.Count > 0 Then
                                    ThreadPool.QueueUserWorkItem(AddressOf defenderActions.DoSendEmail)
                                Else
                                    createLogEntry(LogEntryType.ApplicationError, "no recipients for malicious mailbox configured", "", Nothing, "", "")
                                    noMailToSend = True
                                End If
                            Else
                                createLogEntry(LogEntryType.ApplicationError, "no malicious mailbox configured", "", Nothing, "", "")
                                noMailToSend = True
                            End If

                            ' if neither a user rule nor a transport rule will deliver the email to the malicious mailbox we need still to delete the item
                            If noMailToSend Then
                                createLogEntry(LogEntryType.ApplicationError, "deleting email - no compliance email sent", "", Nothing, "", "")
                                ThreadPool.QueueUserWorkItem(AddressOf defenderActions.DoDeleteEmail)
                            End If

                        Else
                            createLogEntry(LogEntryType.Error, "Email is nothing or not yet sent", "", Nothing, "", "")
                            CurrentInstance.SendMessage(AddinModuleMessages.ShowUnsupportedItemMessage)
                        End If
                    End If
                End If

            Catch ex As System.Exception

                createLogEntry(LogEntryType.Error, "An exception was thrown in the Report and Delete event handler", "", ex, "", "")

            Finally

                ' mailItem is the same object as item through TryCast, so releasing item covers
                ' it. The Explorer or Inspector reference is freed through contextItem.
                If item IsNot Nothing Then
                    Marshal.ReleaseComObject(item)
                    item = Nothing
                End If
                If selection IsNot Nothing Then
                    Marshal.ReleaseComObject(selection)
                    selection = Nothing
                End If
                If store IsNot Nothing Then
                    Marshal.ReleaseComObject(store)
                    store = Nothing
                End If
                If contextItem IsNot Nothing Then
                    Marshal.ReleaseComObject(contextItem)
                    contextItem = Nothing
                End If

            End Try
        Else
            ' The flag value is logged so the skipped action can be traced.
            createLogEntry(LogEntryType.ApplicationError, "Debugging Flag NO_DEFENDER_CHECK", DebuggingFlags.NO_DEFENDER_CHECK, Nothing, "", "")
        End If
    End Sub

    ''' <summary>
    ''' Supplies Visible and Enabled values for the report group and buttons in both windows. The
    ''' controls show only for a saved mail item when the defender ribbon and inbound check settings
    ''' are both on, and the item is not being composed.
    ''' </summary>
    Private Sub AdxDefenderRibbonGroup_PropertyChanging(sender As Object, e As ADXRibbonPropertyChangingEventArgs) Handles AdxDefenderRibbonExplorerGroup.PropertyChanging, AdxDefenderMailReadRibbonGroup.PropertyChanging, AdxRibbonReportDeleteInspectorButton.PropertyChanging, AdxRibbonReportDeleteExplorerButton.PropertyChanging


        If Not DebuggingFlags.NO_DEFENDER_CHECK Then

            ' Other property types leave e.Value untouched, so Add-in Express keeps the control's
            ' own value for them.
            If e.PropertyType = ADXRibbonControlPropertyType.ADXRibbonControlPropertyType_Visible OrElse
         e.PropertyType = ADXRibbonControlPropertyType.ADXRibbonControlPropertyType_Enabled Then

                Dim ribbonGroup As ADXRibbonGroup = TryCast(sender, ADXRibbonGroup)
                If ribbonGroup IsNot Nothing Then
                    createLogEntry(LogEntryType.Debug, $"The {e.PropertyType} callback is called for: " & ribbonGroup.Id, "", Nothing, "", "")
                End If

                Dim ribbonButton As ADXRibbonButton = TryCast(sender, ADXRibbonButton)
                If ribbonButton IsNot Nothing Then
                    createLogEntry(LogEntryType.Debug, $"The {e.PropertyType} callback is called for: " & ribbonButton.Id, "", Nothing, "", "")
                End If

                Dim inspectorObj As Inspector = Nothing

                Dim contextItem As Object = Nothing
                Dim mailItem As MailItem = Nothing
                Dim entryId As String = String.Empty

                Dim ExplorerObj As Explorer = Nothing
                Dim selection As Selection = Nothing

                Try

                    ' Errors while reading the item are caught inside each branch. entryId then
                    ' stays empty, and the final value works out to False rather than skipping the
                    ' assignment.
                    inspectorObj = TryCast(e.Context, Inspector)

                    If inspectorObj IsNot Nothing Then

                        Try
                            createLogEntry(LogEntryType.Debug, $"The {e.PropertyType} callback is called for an inspector window: " & inspectorObj.Caption, "", Nothing, "", "")

                            contextItem = inspectorObj.CurrentItem
                            mailItem = TryCast(contextItem, MailItem)

                            If mailItem IsNot Nothing Then

                                entryId = mailItem.EntryID
                                createLogEntry(LogEntryType.Debug, "EntryID was retrieved successfully: " & entryId, "", Nothing, "", "")

                            End If

                        Catch ex As System.Exception

                            createLogEntry(LogEntryType.ApplicationError, "General error", "", ex, "", "")

                        End Try

                    End If

                    ExplorerObj = TryCast(e.Context, Explorer)

                    ' Explorers showing the Outbox are skipped. entryId stays empty there, so the
                    ' controls are hidden or disabled.
                    If ExplorerObj IsNot Nothing AndAlso Not isOutboxFolder(ExplorerObj) Then

                        Try
                            createLogEntry(LogEntryType.Debug, $"The {e.PropertyType} callback is called for an explorer window: " & ExplorerObj.Caption, "", Nothing, "", "")

                            selection = ExplorerObj.Selection

                            ' As in the click handler, only the first selected item is considered.
                            If selection.Count > 0 Then

                                contextItem = selection.Item(1)
                                mailItem = TryCast(contextItem, MailItem)

                                If mailItem IsNot Nothing Then

                                    entryId = mailItem.EntryID
                                    createLogEntry(LogEntryType.Debug, "EntryID was retrieved successfully: " & entryId, "", Nothing, "", "")

                                End If

                            End If

                        Catch ex As System.Exception

                            createLogEntry(LogEntryType.ApplicationError, "General error", "", ex, "", "")

                        End Try
                    End If

                    If Not DebuggingFlags.NO_DEFENDER_CHECK Then
                        ' An unsaved item has an empty EntryID, so a new draft yields False. A
                        ' received message with a non-empty EntryID yields True only if both
                        ' settings are on and the item is not composed.
                        e.Value = Not String.IsNullOrWhiteSpace(entryId) AndAlso Settings.IsDefenderRibbonEnabled AndAlso Settings.HasInboundCheck AndAlso Not COMHelper.IsComposedItem(contextItem)
                    Else
                        e.Value = False
                    End If

                    createLogEntry(LogEntryType.Debug, $"The {e.PropertyType} callback returns: " & e.Value, "", Nothing, "", "")

                Catch ex As System.Exception

                    createLogEntry(LogEntryType.ApplicationError, "General error", "", ex, "", "")
                Finally
                    ' Releases the current item and the selection. The Inspector and Explorer come
                    ' from the event context and are not released here.
                    If contextItem IsNot Nothing Then
                        Marshal.ReleaseComObject(contextItem)
                        contextItem = Nothing
                    End If
                    If selection IsNot Nothing Then
                        Marshal.ReleaseComObject(selection)
                        selection = Nothing
                    End If

                End Try

            End If
        Else
            createLogEntry(LogEntryType.ApplicationError, "Debugging Flag NO_DEFENDER_CHECK", DebuggingFlags.NO_DEFENDER_CHECK, Nothing, "", "")
        End If
    End Sub

    ''' <summary>
    ''' Removes the window's handle from _backstageOpen when backstage closes, so IsBackstageOpened
    ''' reports False for it again.
    ''' </summary>
    Private Sub AdxBackstageViewInspectors_OnHide(ByVal sender As Object, ByVal context As Object) Handles AdxBackstageViewInspectors.OnHide
        createLogEntry(LogEntryType.Debug, "AdxBackstageViewInspectors_OnHide", "", Nothing, "", "")
        If context IsNot Nothing Then
            Dim wnd As IntPtr = IntPtr.Zero
            Try
                wnd = MyBase.GetOutlookWindowHandle(context)
                If _backstageOpen.Contains(wnd) Then
                    _backstageOpen.Remove(wnd)
                End If
            Catch ex As System.Exception
                createLogEntry(LogEntryType.ApplicationError, "General error", "", ex, "", "")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Records the handle of the window whose backstage just opened. The Contains check keeps each
    ''' handle in the collection at most once.
    ''' </summary>
    Private Sub AdxBackstageViewInspectors_OnShow(ByVal sender As Object, ByVal context As Object) Handles AdxBackstageViewInspectors.OnShow
        createLogEntry(LogEntryType.Debug, "AdxBackstageViewInspectors_OnShow", "", Nothing, "", "")
        If context IsNot Nothing Then
            Dim wnd As IntPtr = IntPtr.Zero
            Try
                wnd = MyBase.GetOutlookWindowHandle(context)
                If Not _backstageOpen.Contains(wnd) Then
                    _backstageOpen.Add(wnd)
                End If
            Catch ex As System.Exception
                createLogEntry(LogEntryType.ApplicationError, "General error", "", ex, "", "")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Lets other code ask whether backstage is currently shown in a given Outlook window. It
    ''' returns False when the collection has not been created.
    ''' </summary>
    Public Function IsBackstageOpened(ByVal outlookWindowPtr As IntPtr) As Boolean
        If _backstageOpen Is Nothing Then
            Return False
        ElseIf _backstageOpen.Contains(outlookWindowPtr) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Decides whether Add-in Express may create the warning form region for a window. The form is
    ''' allowed only for a sent mail in the primary store whose persisted status has a warning pane.
    ''' Along the way, a reply draft is tagged with the unique id of the sent email recorded
    ''' earlier.
    ''' </summary>
    Private Sub AdxOlFormsManager_ADXBeforeFormInstanceCreate(ByVal sender As Object, ByVal args As AddinExpress.OL.BeforeFormInstanceCreateEventArgs) Handles AdxOlFormsManager.ADXBeforeFormInstanceCreate
        If Not DebuggingFlags.NO_DEFENDER_CHECK Then

            Dim newStatus As Boolean = False
            Dim uniqueEmailId As String = String.Empty

            Dim InspectorObj As Inspector = Nothing
            Dim ExplorerObj As Explorer = Nothing
            Dim item As Object = Nothing

            Dim rdoEmail As RDO.RDOMail = Nothing

            Dim selection As Selection = Nothing
            Dim mailItem As MailItem = Nothing

            Dim emailStatus As EmailStatus = Nothing

            Dim replyTo As String = String.Empty
            Try
                createLogEntry(LogEntryType.ApplicationError, "Before form instance create", "", Nothing, "", "")

                ' If both an inspector and an explorer are supplied, the explorer's first selected
                ' item overwrites the inspector's item.
                InspectorObj = TryCast(args.InspectorObj, Inspector)

                If InspectorObj IsNot Nothing Then
                    item = InspectorObj.CurrentItem
                End If

                ' Handle the explorer specific scenario
                ExplorerObj = TryCast(args.ExplorerObj, Explorer)
                If ExplorerObj IsNot Nothing Then
                    selection = ExplorerObj.Selection
                    If selection.Count > 0 Then
                        item = selection.Item(1)
                    End If
                End If

                ' Process now
                If TypeOf (item) Is MailItem Then

                    ' The TypeOf test above already guarantees the cast, so this check only guards
                    ' the logged Return.
                    mailItem = TryCast(item, MailItem)
                    If mailItem Is Nothing Then
                        createLogEntry(LogEntryType.ApplicationError, "Cannot cast to mailItem", "", Nothing, "", "")
                        Return
                    End If

                    ' Unsent item, such as a reply being composed: it never gets the form, but it
                    ' may be linked to the sent email that was shown last.
                    If Not mailItem.Sent Then

                        ' When the draft's reply-to value equals storedTSMessageID, the draft gets
                        ' a TSReplyEmailId user property. Its value is storedUniqueEmailId, which
                        ' the sent-item branch below set on an earlier call.
                        replyTo = COMHelper.GetReplyTo(mailItem, String.Empty)

                        If Not String.IsNullOrEmpty(replyTo) AndAlso replyTo = storedTSMessageID Then
                            COMHelper.AddUserProperty(mailItem, "TSReplyEmailId", storedUniqueEmailId)
                        End If

                        ' The item has ben sent. Now we should show the defender message.
                    ElseIf Not String.IsNullOrWhiteSpace(mailItem.EntryID) AndAlso COMHelper.GetExplorersCount() > 0 AndAlso COMHelper.isPrimaryAccountFolder(mailItem, primaryAccountStoreEntryID) Then

                        ' A sent item qualifies only with a saved entry id, at least one open
                        ' explorer and a primary-store location. The message is then reopened
                        ' through Redemption to read its persisted data.
                        rdoEmail = MAPIManager.RdoSession.GetMessageFromID(mailItem.EntryID)
                        Dim persistenceHelper As IPersistence = PersistenceFactory.Instance.GetPersistenceHelper(rdoEmail)
                        ' Stores the unique id in the shared module field, which later calls for
                        ' reply drafts read.
                        storedUniqueEmailId = persistenceHelper.GetOrSetPersistedEmailData(rdoEmail, False).UniqueEmailId
                        emailStatus = persistenceHelper.GetTsEmailStatus(rdoEmail)

                        ' A missing status or one without a warning pane leaves newStatus False,
                        ' so the form is cancelled.
                        If emailStatus IsNot Nothing AndAlso emailStatus.HasWarningPane Then
                            createLogEntry(LogEntryType.Info, $"Getting the item with Email ID {storedUniqueEmailId} to get the Defender UI created with ID {emailStatus.Id}.", "", Nothing, "", "")
                            newStatus = True
                        End If

                    End If

                End If

                ' Every path that does not set newStatus, including non-mail items and empty
                ' selections, cancels creation.
                args.Cancel = Not newStatus
            Catch ex As System.Exception
                ' Any failure cancels creation, so an error never leaves a half-built form region
                ' on the window.
                args.Cancel = True
                createLogEntry(LogEntryType.Error, "Can't retrieve the current item's entry ID.", "", ex, "", "")
            Finally
                ' Each COM reference obtained here is released. mailItem shares the object held by
                ' item.
                If selection IsNot Nothing Then
                    Marshal.ReleaseComObject(selection)
                    selection = Nothing
                End If
                If rdoEmail IsNot Nothing Then
                    Marshal.ReleaseComObject(rdoEmail)
                    rdoEmail = Nothing
                End If
                If item IsNot Nothing Then
                    Marshal.ReleaseComObject(item)
                    item = Nothing
                End If
            End Try
        Else
            createLogEntry(LogEntryType.ApplicationError, "Debugging Flag NO_DEFENDER_CHECK", DebuggingFlags.NO_DEFENDER_CHECK, Nothing, "", "")
        End If
    End Sub

    ''' <summary>
    ''' Turns the report's HTTP response into a pass or fail value.
    ''' </summary>
    Public Shared Function FeedbackValidator(ByVal message As HttpResponseMessage) As Boolean

        Dim responseMessage = message
        ' Worked cases: 200 gives True. 400 with code EMAIL_NOT_FOUND gives True. 400 with any
        ' other code gives False. 500 gives False.
        Dim result As Boolean = responseMessage.IsSuccessStatusCode

        ' Only a 400 body is read and parsed. Every other status keeps the IsSuccessStatusCode
        ' result.
        If responseMessage.StatusCode = Net.HttpStatusCode.BadRequest Then
            Try
                ' Runs the async read on a thread-pool thread and blocks for the result. The await
                ' then has no UI synchronization context to resume on, so the blocking wait does
                ' not deadlock on that context.
                Dim responseContent = Task.Run(Async Function() Await responseMessage.Content.ReadAsStringAsync()).Result
                Dim feedbackResponse = New Response(Of [Error])(responseContent)
                ' A 400 that only means the server does not know the email is treated as accepted.
                result = feedbackResponse.DeserialisedResponse.Code = "EMAIL_NOT_FOUND"
                createLogEntry(LogEntryType.Info, feedbackResponse.DeserialisedResponse.Message, "", Nothing, "", "")

            Catch ex As System.Exception
                createLogEntry(LogEntryType.Error, "Can't validate an HTTP response.", "", ex, "", "")
            End Try
        End If

        ' If reading or parsing the 400 body throws, result is still False from the status check.
        Return result
    End Function

    ''' <summary>
    ''' Makes sure the window has a form region and passes the status to it. Status may be Nothing,
    ''' which is handed to ShowDefenderForm unchanged.
    ''' </summary>
    Public Sub ApplyDefenderStatusToOutlookWindow(ByVal window As Object, ByVal status As EmailStatus)
        Try
            ' Creates the form region for this window first if it has none, then fetches it again.
            Dim defenderUi = AdxOlFormsCollectionItem.GetForm(window)

            If defenderUi Is Nothing Then
                AdxOlFormsCollectionItem.ApplyTo(window)
            End If

            createLogEntry(LogEntryType.ApplicationError, "Trying to get an instance of the form region for an Outlook window", "", Nothing, "", "")

            ' After ApplyTo, GetForm can still return Nothing. That case is only logged.
            defenderUi = AdxOlFormsCollectionItem.GetForm(window)

            If defenderUi IsNot Nothing Then

                createLogEntry(LogEntryType.ApplicationError, "Trying to cast an instance of the form region to the defender form", "", Nothing, "", "")

                ' The form found may not be the defender region type. In that case ApplyTo is
                ' called once more and the cast is retried, without any further attempts.
                Dim defenderRegion = TryCast(defenderUi, DefenderFormRegion)

                If defenderRegion IsNot Nothing Then

                    createLogEntry(LogEntryType.ApplicationError, "Trying to display an instance of the defender form region for an Outlook window with a status", "", Nothing, "", "")

                    If status IsNot Nothing Then
                        createLogEntry(LogEntryType.Info, $"Getting the form region to get the Defender UI validated with status ID {status.Id}.", "", Nothing, "", "")
                    Else
                        createLogEntry(LogEntryType.Info, $"No status is available. The Defender UI should be removed.", "", Nothing, "", "")
                    End If

                    ' ShowDefenderForm receives the status as given, whether or not one is
                    ' available.
                    defenderRegion.ShowDefenderForm(status)

                Else

                    createLogEntry(LogEntryType.ApplicationError, "Forcing to create an instance of the form region for an Outlook window", "", Nothing, "", "")
                    AdxOlFormsCollectionItem.ApplyTo(window)

                    createLogEntry(LogEntryType.ApplicationError, "Trying to get an instance of the defender form region for an Outlook window", "", Nothing, "", "")

                    ' Second and last attempt. If the cast still fails, the window is left without
                    ' the defender UI.
                    defenderRegion = TryCast(AdxOlFormsCollectionItem.GetForm(window), DefenderFormRegion)

                    If defenderRegion IsNot Nothing Then

                        createLogEntry(LogEntryType.ApplicationError, "Trying to display an instance of the defender form region for an Outlook window with a status", "", Nothing, "", "")

                        If status IsNot Nothing Then
                            createLogEntry(LogEntryType.Info, $"Getting the form region to get the Defender UI validated with status id {status.Id}.", "", Nothing, "", "")
                        Else
                            createLogEntry(LogEntryType.Info, $"No status is available. The Defender UI should be removed.", "", Nothing, "", "")
                        End If

                        defenderRegion.ShowDefenderForm(status)

                    Else
                        createLogEntry(LogEntryType.Debug, "DefenderFormRegion is nothing. Can't get an instance of the form region class.", "", Nothing, "", "")
                    End If

                End If

            Else
                ' Any exception above is caught and logged, so the caller never sees a failure
                ' from this method.
                createLogEntry(LogEntryType.Debug, "Can't get an instance of the form region class. The form is absent.", "", Nothing, "", "")
            End If

        Catch ex As System.Exception
            createLogEntry(LogEntryType.Error, "DefenderFormRegion is nothing. Can't get an instance of the form region class.", "", ex, "", "")
        End Try
    End Sub

End Class
