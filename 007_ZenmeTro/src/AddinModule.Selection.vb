' Tracks the item selected in an Outlook explorer and keeps the add-in's item event connection and
' its defender form region in step with it. The explorer activate and selection change handlers
' skip the Outbox, non-primary accounts and non-explorer views, then call ConnectToSelectedItem.
' That method compares the first selected mail item with the one already connected, reconnects
' when it differs, and hands the item to processDefender. processDefender reads or records the
' email status of sent items in shared fields, queues unresolved ones for polling, and shows the
' status through the form region helpers. Those fields also let a later unsent item whose reply-to
' ID matches be tagged with the original's unique email ID.
Imports System.Net.Mail
Imports System.Collections.Concurrent
Imports System.Reflection
Imports AddinExpress.OL
Imports AddinExpress.MSO
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Redemption
Imports System.Security.Permissions
Imports Newtonsoft.Json
Imports Zenbetra.Common
Imports Zenbetra.Common.Logging
Imports Zenbetra.Common.Extensions
Imports ElveNix.Utils
Imports Zenbetra.MAPI
Partial Public Class AddinModule
    Inherits ADXAddinModule

#Region "Designer generated code"
#End Region

#Region "INITIALIZATION"


    ''' <summary>
    ''' Lazily resolves and caches the primary store ID from the RDO session's user root store
    ''' folder ID, keeping only the text before the first "--". For example, a lookup result of
    ''' "abc--def" caches "abc". A blank lookup result is not cached, so the next read tries again.
    ''' </summary>
    Public Shared Property PrimaryStoreID As String
        Get
            If String.IsNullOrWhiteSpace(_primaryStoreId) Then
                Dim strPrimaryStoreID = ICS.get_user_root_Store_FolderID(MAPIManager.RdoSession)
                If Not String.IsNullOrWhiteSpace(strPrimaryStoreID) Then
                    _primaryStoreId = Split(strPrimaryStoreID, "--")(0)
                End If
            End If
            Return _primaryStoreId
        End Get
        Set(ByVal Value As String)
            ' Overrides the cached value; assigning a blank value makes the next read look the ID
            ' up again.
            _primaryStoreId = Value
        End Set
    End Property

#End Region

#Region "ITEM SELECTION CONNECT/DISCONNECT"

    ''' <summary>
    ''' Connects the item event wrapper to the explorer's first selected mail item and refreshes the
    ''' defender UI for it. hadNoValidItem records that nothing usable was found, and the outer
    ''' Finally uses it to clear the form region and drop any existing connection. An early Exit Sub
    ''' that leaves the flag False keeps the current form region and connection as they are.
    ''' </summary>
    Private Sub ConnectToSelectedItem(ByVal explorer As Object, ByVal window As Object)
        Dim selectedItems As Outlook.Selection = Nothing
        Dim outlookExplorer As Outlook._Explorer = Nothing
        Dim folder As Outlook.Folder = Nothing
        Dim folderParent As Object = Nothing
        Dim item As Object = Nothing
        Dim storedEntryID As String = String.Empty
        Dim hadNoValidItem As Boolean = False
        Dim mailItem As Outlook.MailItem = Nothing
        Dim releaseCOM As Boolean = False

        Try
            ' With no explorer open there is nothing to read, and the outer Finally still runs for
            ' this exit and clears the form region.
            If COMHelper.GetExplorersCount() = 0 Then
                hadNoValidItem = True
                createLogEntry(5, "No explorers open")
                Exit Sub
            End If

            Try
                outlookExplorer = TryCast(explorer, Outlook._Explorer)

                selectedItems = outlookExplorer.Selection
                folder = outlookExplorer.CurrentFolder
                folderParent = folder.Parent

                ' A folder whose Parent is the NameSpace is a store root. A selection shown on a
                ' root folder is cleared instead of connected.
                If TypeOf folderParent Is Outlook.NameSpace And selectedItems.Count > 0 Then
                    ' Hosts below major version 14 take the older branch. For a root folder with
                    ' no items, it re-assigns the current folder to itself.
                    If HostMajorVersion < 14 Then
                        Dim outlookItems As Outlook._Items = Nothing
                        Try
                            outlookItems = folder.Items
                            If outlookItems IsNot Nothing Then
                                If outlookItems.Count <= 0 Then
                                    outlookExplorer.CurrentFolder = folder
                                End If
                            End If
                        Catch ex As Exception
                            createLogEntry(5, "Clearing the selection on the view for the root folder.")
                        Finally
                            If outlookItems IsNot Nothing Then
                                Marshal.ReleaseComObject(outlookItems)
                                outlookItems = Nothing
                            End If
                        End Try
                    Else
                        ' ClearSelection is invoked by late binding, so it is resolved only at run
                        ' time, on hosts of version 14 or later. The Exit Sub leaves
                        ' hadNoValidItem False, so the form region and connection are not touched
                        ' for root folders.
                        outlookExplorer.GetType().InvokeMember("ClearSelection", BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.InvokeMethod Or BindingFlags.IgnoreReturn, Nothing, outlookExplorer, Nothing)
                        Exit Sub
                    End If
                End If
            Catch ex As Exception
                ' These two HRESULTs are logged as a closed explorer; any other failure is logged
                ' as a missing selection. Both paths set hadNoValidItem, so the Finally clears the
                ' UI.
                If (ex.HResult = -1906180087 Or ex.HResult = -1836974071) Then
                    createLogEntry(5, "An instance of the Explorer window is already closed.")
                Else
                    createLogEntry(5, "No selection exists on the view.")
                End If
                hadNoValidItem = True
                Exit Sub
            Finally
                ' Only the selection is needed after this point, so the folder and its parent are
                ' released here on every path.
                If folder IsNot Nothing Then
                    Marshal.ReleaseComObject(folder)
                    folder = Nothing
                End If
                If folderParent IsNot Nothing Then
                    Marshal.ReleaseComObject(folderParent)
                    folderParent = Nothing
                End If
            End Try

            If selectedItems.Count = 0 Then
                hadNoValidItem = True
                createLogEntry(5, "No items are selected.")
                Exit Sub
            End If

            'Get currently connected item
            If outlookItemEvents IsNot Nothing AndAlso outlookItemEvents.IsConnected Then
                ' The entry ID of the item already connected is kept so that the new selection can
                ' be compared with it below. It stays empty when nothing is connected or the
                ' connected item is not mail.
                Try
                    item = outlookItemEvents.ItemObj
                    If TypeOf item Is Outlook._MailItem Then
                        mailItem = TryCast(item, Outlook._MailItem)
                        storedEntryID = mailItem.EntryID
                    End If
                Catch ex As Exception
                    createLogEntry(5, "Error getting item from the events class.", "", ex)
                End Try
            End If


            Try
                If selectedItems.Count > 0 Then
                    ' Outlook collections are 1-based, and only the first selected item is used
                    ' even when several are selected.
                    item = selectedItems.Item(1)
                    mailItem = TryCast(item, Outlook._MailItem)
                    ' A non-mail selection still goes through the defender check, but
                    ' processDefender only logs for such items. The hadNoValidItem flag then makes
                    ' the Finally clear the form region and disconnect.
                    If mailItem Is Nothing Then
                        createLogEntry(5, "Item is not mailItem")
                        hadNoValidItem = True
                        If Settings.HasInboundCheck AndAlso Not COMHelper.IsForbiddenFolder(item) AndAlso Not DebuggingFlags.NO_DEFENDER_CHECK Then
                            createLogEntry(5, "Inbound check enabled")
                            processDefender(item, window)
                        End If
                        If item IsNot Nothing Then
                            Marshal.ReleaseComObject(item)
                            item = Nothing
                        End If
                        Exit Sub
                    End If
                End If
            Catch ex As Exception
                createLogEntry(LogEntryType.Exception, "Error getting item from selection", ex:=ex)
                hadNoValidItem = True
                If item IsNot Nothing Then
                    Marshal.ReleaseComObject(item)
                    item = Nothing
                End If
                Exit Sub
            End Try

            ' When the selection differs from the connected item, the old connection is removed
            ' and the code falls through to connect the new item. When it is the same item, only
            ' the UI is refreshed and the method returns.
            If Not String.IsNullOrWhiteSpace(storedEntryID) Then
                If Not COMHelper.CompareEntryIDs(mailItem.EntryID, storedEntryID) Then
                    createLogEntry(5, "Disconnecting from the previously connected Outlook item")
                    createLogEntry(3, "Disconnecting from previous Outlook item")
                    outlookItemEvents.RemoveConnection()
                Else
                    createLogEntry(3, "Item has not changed")

                    ' For the unchanged item, the status is refreshed with refreshOnly True, so
                    ' processDefender does not queue it for a fast poll again. An open inline
                    ' response instead marks the selection as invalid.
                    If Settings.HasInboundCheck AndAlso Not COMHelper.IsComposedItem(mailItem) AndAlso Not COMHelper.IsForbiddenFolder(item) AndAlso Not DebuggingFlags.NO_DEFENDER_CHECK Then
                        If Not COMHelper.IsInlineResponseOpenedForWindow(explorer, inlineResponsesDictionary) Then
                            If AdxOlFormsCollectionItem IsNot Nothing Then
                                If HasDefenderFormRegion(window) Then
                                    processDefender(mailItem, window, True)
                                Else
                                    createLogEntry(5, "Can't locate the form region instance for an active Outlook window.")
                                End If
                            Else
                                createLogEntry(5, "AdxOlFormsCollectionItem is nothing.")
                            End If
                        Else
                            hadNoValidItem = True
                            If Not outlookItemEvents.IsConnected Then
                                mailItem.ReleaseComObject()
                            End If
                        End If
                    End If

                    createLogEntry(5, "The selection has not been changed.")
                    Exit Sub
                End If
            End If

            'Connect to the selected item
            If item IsNot Nothing Then
                ' Composed items are never connected. They are released here unless the event
                ' wrapper holds a connection.
                If COMHelper.IsComposedItem(mailItem) Then
                    hadNoValidItem = True
                    If Not outlookItemEvents.IsConnected Then
                        mailItem.ReleaseComObject()
                    End If
                    Exit Sub
                End If

                ' Returning here leaves hadNoValidItem False, so an open inline response keeps
                ' whatever the form region currently shows.
                If COMHelper.IsInlineResponseOpenedForWindow(explorer, inlineResponsesDictionary) Then
                    Exit Sub
                End If

                If outlookItemEvents IsNot Nothing Then
                    ' A failed ConnectTo sets releaseCOM, and the Finally then releases mailItem.
                    ' After a successful connection the reference is left unreleased here.
                    releaseCOM = Not outlookItemEvents.ConnectTo(mailItem, True)
                End If
                createLogEntry(5, "Connected to Outlook item")

                If Settings.HasInboundCheck AndAlso Not COMHelper.IsForbiddenFolder(item) AndAlso Not DebuggingFlags.NO_DEFENDER_CHECK Then
                    createLogEntry(5, "Inbound check enabled")
                    processDefender(mailItem, window)
                End If

            End If

        Catch ex As System.Exception
            createLogEntry(LogEntryType.Exception, "General error", ex:=ex)
        Finally
            Try
                ' releaseCOM is only set after the item was fetched, so mailItem is not Nothing
                ' when it is released here.
                If releaseCOM Then
                    mailItem.ReleaseComObject()
                End If

                If hadNoValidItem Then
                    createLogEntry(5, "No new item or not supported, hiding the form region")
                    If Settings.HasInboundCheck AndAlso Not DebuggingFlags.NO_DEFENDER_CHECK Then
                        Try
                            ' GetForm can throw once the explorer has closed. Only that
                            ' HRESULT is logged; other failures are dropped without a log
                            ' entry.
                            ' Passing Nothing is the same call processDefender makes for
                            ' items outside its scope.
                            ShowDefenderFormRegion(window, Nothing, "Getting the form region to get the Defender UI validated.")
                        Catch ex As System.Exception
                            If ex.HResult = -2146232828 Then
                                createLogEntry(5, "An instance of the Explorer window is already closed.")
                            End If
                        End Try
                    End If

                    createLogEntry(5, "No new item or not supported, disconnecting from the previously connected Outlook item")
                    If outlookItemEvents IsNot Nothing AndAlso outlookItemEvents.IsConnected Then
                        outlookItemEvents.RemoveConnection()
                    End If
                End If


            Catch ex As Exception
                createLogEntry(LogEntryType.Exception, "Error disconnecting from item", "", ex)
            End Try
            ' The selection is released on every path, including each early Exit Sub above.
            If selectedItems IsNot Nothing Then
                selectedItems.ReleaseComObject()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Handles only MailItems that are outside Sent Items and belong to the primary account folder,
    ''' and only while an explorer is open. For an unsent item, it tags the item when its reply-to
    ''' ID equals the message ID stored from the last sent item processed. For a sent item, it
    ''' records that item's IDs and shows its status. A sent item must therefore be processed before
    ''' its reply for the tagging to happen.
    ''' </summary>
    Sub processDefender(ByVal item As Object, ByVal window As Object, Optional ByVal refreshOnly As Boolean = False)
        Try
            Dim mailItem As Outlook.MailItem = Nothing
            Dim replyToMessageId As String = String.Empty
            If TypeOf item Is Outlook.MailItem Then
                If Not Me.isSentItemsFolder(item) AndAlso COMHelper.GetExplorersCount() > 0 AndAlso COMHelper.isPrimaryAccountFolder(item, Me.primaryAccountStoreEntryID) Then
                    mailItem = TryCast(item, Outlook.MailItem)
                    If mailItem Is Nothing Then
                        createLogEntry(3, "Cannot cast to mailItem")
                        Exit Sub
                    End If


                    ' Unsent branch. It reads storedTSMessageID and storedUniqueEmailId, which
                    ' only the sent branch below writes; an empty reply-to ID never matches.
                    If Not mailItem.Sent Then
                        replyToMessageId = COMHelper.GetReplyTo(mailItem, String.Empty)
                        If Not String.IsNullOrEmpty(replyToMessageId) AndAlso replyToMessageId = storedTSMessageID Then
                            'Found Reply To message Id, add parameter to the original reply to mail
                            COMHelper.AddUserProperty(item, "TSReplyEmailId", storedUniqueEmailId)
                        End If
                    Else


                        'SENT ITEM
                        Dim entryID As String = item.EntryID
                        If Not String.IsNullOrWhiteSpace(entryID) Then
                            Dim tsEmailStatus As Zenbetra.API.Model.Scribe.V1.Emails.Status.EmailStatus = Nothing
                            Try
                                ' The status and persisted email data are read through the helper
                                ' that the factory chooses for this item.
                                Dim persistenceHelper = PersistenceFactory.Instance.GetPersistenceHelper(item)
                                tsEmailStatus = persistenceHelper.GetTsEmailStatus(item)
                                Dim persistedEmailData = persistenceHelper.GetOrSetPersistedEmailData(item, False)

                                storedTSMessageID = COMHelper.GetMessageId(item, String.Empty)

                                storedUniqueEmailId = persistedEmailData.UniqueEmailId
                                ' This assigns the class-level storedEntryID, since this method
                                ' has no local of that name, unlike ConnectToSelectedItem.
                                storedEntryID = entryID
                                ' A missing status or one still Checking is queued for an
                                ' immediate poll. A refresh of an unchanged selection (refreshOnly
                                ' True) skips the queue so the same item is not re-added on every
                                ' reselect.
                                If tsEmailStatus Is Nothing OrElse tsEmailStatus.Status = Zenbetra.API.Model.Scribe.V1.Emails.Status.EmailStatusType.Checking Then
                                    Dim emailId As String = storedUniqueEmailId
                                    If Not refreshOnly Then
                                        If Not String.IsNullOrWhiteSpace(entryID) Then
                                            createLogEntry(4, $"Adding email with email ID {emailId} to status poll for immediate poll")
                                            TEmailStatusPoller.AddToFastQueue(entryID, emailId)
                                        End If
                                    End If
                                End If

                                ' The form region is updated even when tsEmailStatus is Nothing,
                                ' but only for a window that COMHelper accepts as valid.
                                Try
                                    If COMHelper.IsValidWindow(window) Then
                                        ApplyDefenderFormRegion(window, tsEmailStatus)
                                    End If

                                Catch ex As Exception
                                    createLogEntry(LogEntryType.Exception, "General error", ex:=ex)
                                End Try
                            Catch ex As Exception
                                createLogEntry(LogEntryType.Exception, "General error", ex:=ex)
                            End Try
                        Else
                            Exit Sub
                        End If
                    End If
                Else
                    ' Sent Items, secondary accounts and the no-explorer case all end here with
                    ' the status cleared.
                    ShowDefenderFormRegion(window, Nothing, "Getting the form item to get the Defender UI validated/hidden.")
                    createLogEntry(3, "Item from Sent Items or Secondary Account")
                End If
            Else
                createLogEntry(3, "Item not supported mailItem")
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.Exception, "General error", ex:=ex)
        End Try
        createLogEntry(5, "ProcessDefender Finished")
    End Sub

    ' The lines that name the defender form region stand in the small methods below, apart from the
    ' item handlers: where its class can't load (it hosts WPF through WindowsFormsIntegration), only
    ' these calls fail, in the handlers' Try blocks, and the rest of each handler runs.

    Private Function HasDefenderFormRegion(ByVal window As Object) As Boolean
        ' Reports whether the window already has a defender form region instance.
        ' ConnectToSelectedItem uses it to skip the refresh when there is none.
        Return TryCast(AdxOlFormsCollectionItem.GetForm(window), DefenderFormRegion) IsNot Nothing
    End Function

    ''' <summary>
    ''' Shows the status in the window's defender form region, if it has one; Nothing clears it.
    ''' </summary>
    Private Sub ShowDefenderFormRegion(ByVal window As Object, ByVal status As Zenbetra.API.Model.Scribe.V1.Emails.Status.EmailStatus, ByVal message As String)
        Dim currentFormRegion = TryCast(AdxOlFormsCollectionItem.GetForm(window), DefenderFormRegion)
        If currentFormRegion IsNot Nothing Then
            createLogEntry(LogEntryType.ActiveDirectory, message)
            currentFormRegion.ShowDefenderForm(status)
        End If
    End Sub

    ''' <summary>
    ''' Shows the status in the window's form region. When no instance exists yet, it applies the
    ''' forms collection item to the window and looks it up once more; only a second miss is logged.
    ''' </summary>
    Private Sub ApplyDefenderFormRegion(ByVal window As Object, ByVal tsEmailStatus As Zenbetra.API.Model.Scribe.V1.Emails.Status.EmailStatus)
        Dim defenderFormRegion = TryCast(AdxOlFormsCollectionItem.GetForm(window), DefenderFormRegion)

        If defenderFormRegion IsNot Nothing Then
            createLogEntry(3, $"Getting the item with Email ID {storedUniqueEmailId} to get the Defender UI validated.")
            defenderFormRegion.ShowDefenderForm(tsEmailStatus)
        Else
            AdxOlFormsCollectionItem.ApplyTo(window)
            defenderFormRegion = TryCast(AdxOlFormsCollectionItem.GetForm(window), DefenderFormRegion)
            If defenderFormRegion IsNot Nothing Then
                createLogEntry(3, $"Getting the item with Email ID {storedUniqueEmailId} to get the Defender UI validated.")
                defenderFormRegion.ShowDefenderForm(tsEmailStatus)
            Else
                createLogEntry(5, "DefenderFormRegion is nothing. Can't get an instance of the form region class.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hides the region instead of passing it a status. The selection change handler uses this
    ''' while an inline response is open.
    ''' </summary>
    Private Sub HideDefenderFormRegion(ByVal explorer As Object)
        Dim currentFormRegion = TryCast(AdxOlFormsCollectionItem.GetForm(explorer), DefenderFormRegion)
        If currentFormRegion IsNot Nothing Then
            createLogEntry(LogEntryType.ActiveDirectory, "Hiding the form region.")
            currentFormRegion.Hide()
        End If
    End Sub

    ''' <summary>
    ''' Runs the same filters as the selection change handler, passing the explorer both as the
    ''' explorer and as the window. The ribbon tab is invalidated on every exit, even when Settings
    ''' has the defender ribbon disabled.
    ''' </summary>
    Private Sub adxOutlookEvents_ExplorerActivate(sender As Object, explorer As Object) Handles adxOutlookEvents.ExplorerActivate
        Try
            createLogEntry(5, "ExplorerActivate")
            If Not DebuggingFlags.NO_ITEM_CONNECTION Then
                If Not isOutboxFolder(explorer) Then
                    If COMHelper.IsPrimaryAccountExplorer(explorer, Me.primaryAccountStoreEntryID) Then
                        If COMHelper.IsInExplorerView(explorer) Then
                            ConnectToSelectedItem(explorer, explorer)
                        End If
                    End If
                End If
            Else
                createLogEntry(LogEntryType.Trace, "DebuggingFlags.NO_ITEM_CONNECTION", DebuggingFlags.NO_ITEM_CONNECTION)
            End If

        Catch ex As System.Exception
            createLogEntry(LogEntryType.Exception, "General error", ex:=ex)
        Finally
            Me.AdxDefenderRibbonTab.Invalidate()
        End Try
    End Sub

    ''' <summary>
    ''' An active inline response hides the form region without touching the item connection.
    ''' Otherwise the selection is connected only while the explorer is in its normal view.
    ''' </summary>
    Private Sub adxOutlookEvents_ExplorerSelectionChange(sender As Object, ByVal explorer As Object) Handles adxOutlookEvents.ExplorerSelectionChange
        Try
            createLogEntry(LogEntryType.Trace, "ExplorerSelectionChange")
            If Not DebuggingFlags.NO_ITEM_CONNECTION Then
                If Not isOutboxFolder(explorer) Then
                    If COMHelper.IsPrimaryAccountExplorer(explorer, Me.primaryAccountStoreEntryID) Then

                        If COMHelper.IsInlineResponseActive(explorer) Then
                            createLogEntry(LogEntryType.Trace, "InlineResponse is opened")
                            ' Hiding also needs the forms collection item to be enabled.
                            If Settings.HasInboundCheck And AdxOlFormsCollectionItem.Enabled AndAlso Not DebuggingFlags.NO_DEFENDER_CHECK Then
                                HideDefenderFormRegion(explorer)
                            End If
                        ElseIf COMHelper.IsInExplorerView(explorer) Then
                            createLogEntry(LogEntryType.Trace, "InlineResponse is absent")
                            ConnectToSelectedItem(explorer, explorer)
                        End If

                    End If
                End If
            Else
                createLogEntry(LogEntryType.Trace, "DebuggingFlags.NO_ITEM_CONNECTION", DebuggingFlags.NO_ITEM_CONNECTION)
            End If

        Catch ex As System.Exception
            createLogEntry(LogEntryType.Exception, "General error", ex:=ex)
        Finally
            ' Unlike ExplorerActivate, the ribbon is invalidated here only when Settings enables
            ' the defender ribbon.
            If Settings.IsDefenderRibbonEnabled Then
                Me.AdxDefenderRibbonTab.Invalidate()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Treats a folder as the Outbox when its entry ID equals the stored Outbox ID or its name is
    ''' "Outbox" in any letter case, so a folder named "OUTBOX" in any store also matches. Any
    ''' failure returns False. Only the folder is released; the explorer belongs to the caller.
    ''' </summary>
    Private Function isOutboxFolder(explorer As Object) As Boolean
        isOutboxFolder = False
        Dim outlookFolder As Outlook.Folder = Nothing
        Dim outlookExplorer As Outlook._Explorer = Nothing
        Try
            If COMHelper.GetExplorersCount() > 0 Then
                outlookExplorer = TryCast(explorer, Outlook._Explorer)
                Try
                    outlookFolder = outlookExplorer.CurrentFolder
                Catch ex As Exception
                    createLogEntry(5, "No Folder exists on the view.")
                    Return False
                End Try

                ' The entry IDs are compared as plain strings here, while isSentItemsFolder
                ' compares them through COMHelper.CompareEntryIDs.
                If outlookFolder.EntryID = Me.outboxFolderEntryID Or LCase(outlookFolder.Name) = LCase("Outbox") Then
                    createLogEntry(5, "User is in Outbox")
                    Return True
                Else
                    createLogEntry(5, "User is not in Outbox")
                    Return False
                End If
            Else
                createLogEntry(5, "No explorers open")
                Return False
            End If
        Catch ex As System.Exception
            createLogEntry(LogEntryType.Exception, "General error", ex:=ex)
            isOutboxFolder = False
        Finally
            If outlookFolder IsNot Nothing Then
                Marshal.ReleaseComObject(outlookFolder)
                outlookFolder = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Checks the parent folder of a mail item or a meeting item against the stored Sent Items
    ''' entry ID, or against the name "Sent Items" in any letter case. Any other item type, a
    ''' missing parent, no open explorer or an exception all give False.
    ''' </summary>
    Private Function isSentItemsFolder(item As Object) As Boolean
        isSentItemsFolder = False
        Dim outlookFolder As Outlook.Folder = Nothing
        Dim mailItem As Outlook.MailItem = Nothing
        Dim meetingItem As Outlook.MeetingItem = Nothing
        Try
            If COMHelper.GetExplorersCount() > 0 Then
                mailItem = TryCast(item, Outlook.MailItem)

                If mailItem IsNot Nothing Then
                    Try
                        ' TryCast gives Nothing when the parent is not a Folder.
                        outlookFolder = TryCast(mailItem.Parent, Outlook.Folder)
                    Catch ex As Exception
                        createLogEntry(5, "No Folder exists for mail item.")
                        Return False
                    End Try


                    If COMHelper.CompareEntryIDs(outlookFolder.EntryID, Me.sentItemsFolderEntryID) Or LCase(outlookFolder.Name) = LCase("Sent Items") Then
                        createLogEntry(5, "User is in Sent Items")
                        Return True
                    Else
                        createLogEntry(3, "User is not in Sent Items")
                        Return False
                    End If
                Else
                    meetingItem = TryCast(item, Outlook.MeetingItem)
                    If meetingItem IsNot Nothing Then


                        Try
                            outlookFolder = TryCast(meetingItem.Parent, Outlook.Folder)
                        Catch ex As Exception
                            createLogEntry(5, "No Folder exists for meeting item.")
                            Return False
                        End Try

                        ' The meeting branch applies the same two tests as the mail branch.
                        If COMHelper.CompareEntryIDs(outlookFolder.EntryID, Me.sentItemsFolderEntryID) Or LCase(outlookFolder.Name) = LCase("Sent Items") Then
                            createLogEntry(5, "User is in Sent Items")
                            Return True
                        Else
                            createLogEntry(3, "User is not in Sent Items")
                            Return False
                        End If

                    End If
                End If
            Else
                createLogEntry(5, "No explorers open")
            End If
        Catch ex As System.Exception
            createLogEntry(LogEntryType.Exception, "General error", ex:=ex)
        Finally
            ' The parent folder is released on every return path, including the early returns
            ' inside the Try.
            If outlookFolder IsNot Nothing Then
                Marshal.ReleaseComObject(outlookFolder)
                outlookFolder = Nothing
            End If
        End Try
        Return False
    End Function
#End Region


End Class
