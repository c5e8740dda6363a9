Imports ElveNix.IO
Imports Redemption
Imports Zenbetra.API.Model.Scribe.V1.Emails.Status
Imports Zenbetra.MAPI
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' Helpers over the Outlook object model's items, folders and windows. What RDOHelper already does
''' for an RDOMail is done on the item's RDO twin.
''' </summary>
Public Class COMHelper

    ''' <summary>
    ''' Every Outlook call below goes through this property. It reads the application from
    ''' AddinModule.CurrentInstance, so these helpers only work once that instance exists.
    ''' </summary>
    Private Shared ReadOnly Property App As Outlook._Application
        Get
            Return AddinModule.CurrentInstance.OutlookApp
        End Get
    End Property

    ''' <summary>
    ''' Turns an Outlook item into its Redemption object so the RDOHelper methods can be reused.
    ''' CType throws InvalidCastException if the result is not an RDOMail, for example for an item
    ''' that is not a mail.
    ''' </summary>
    Private Shared Function ToRDO(item As Object) As RDOMail
        Return CType(MAPIManager.RdoSession.GetRDOObjectFromOutlookObject(item), RDOMail)
    End Function

#Region "Items"
    ''' <summary>
    ''' Find comes before Add, so a second call with the same name overwrites the existing property
    ''' instead of adding another. The property is always created as text, whatever the type of
    ''' value. Save runs on every call, so each call persists the item at once.
    ''' </summary>
    Public Shared Sub AddUserProperty(item As Object, name As String, value As Object)
        Dim prop = item.UserProperties.Find(name)
        If prop Is Nothing Then prop = item.UserProperties.Add(name, Outlook.OlUserPropertyType.olText)
        prop.Value = value
        item.Save()
    End Sub

    Public Shared Function GetMapiProperty(item As Object, name As String) As Object
        Return item.PropertyAccessor.GetProperty(name)
    End Function

    Public Shared Function GetMessageId(item As Object, TS_tracking_ID As String) As String
        Return RDOHelper.GetMessageId(ToRDO(item), TS_tracking_ID)
    End Function

    ''' <summary>
    ''' An item without the in-reply-to property makes GetProperty throw. That is logged at debug
    ''' level and becomes an empty string, so callers never see the exception.
    ''' </summary>
    Public Shared Function GetReplyTo(item As Object, TS_tracking_ID As String) As String
        Try
            Return CStr(item.PropertyAccessor.GetProperty(Consts.PR_IN_REPLY_TO_ID_W))
        Catch ex As Exception
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.Debug, "No in-reply-to id", "", ex, "", TS_tracking_ID)
            Return String.Empty
        End Try
    End Function

    Public Shared Function GetPRSearchKey(item As Object) As String
        Return RDOHelper.GetPRSearchKey(ToRDO(item))
    End Function

    Public Shared Function GetTsEmailId(item As Object) As String
        Return RDOHelper.GetTsEmailID(ToRDO(item))
    End Function

    Public Shared Function GetOrSetTsEmailId(item As Object) As String
        Return RDOHelper.GetOrSetTsEmailID(ToRDO(item))
    End Function

    Public Shared Function getTsEmailStatus(item As Object) As EmailStatus
        Return RDOHelper.getTsEmailStatus(ToRDO(item))
    End Function

    Public Shared Function GetTsEmailStatusAsString(item As Object) As String
        Return RDOHelper.GetTsEmailStatusAsString(ToRDO(item))
    End Function

    Public Shared Sub AddTsStatusUserProperty(item As Object, status As EmailStatus)
        RDOHelper.AddTsStatusUserProperty(ToRDO(item), status)
    End Sub

    Public Shared Sub UpdateTsStatusUserProperty(item As Object, status As EmailStatus)
        RDOHelper.UpdateTsStatusUserProperty(ToRDO(item), status)
    End Sub

    Public Shared Sub DeleteTsStatusUserProperty(item As Object)
        RDOHelper.DeleteTsStatusUserProperty(ToRDO(item))
    End Sub

    Public Shared Function GetEmailHeaders(item As Object) As String
        Return RDOHelper.GetEmailHeaders(ToRDO(item))
    End Function

    Public Shared Function GetEmailHash(item As Object) As ParsedEmailHash
        Return RDOHelper.GetEmailHash(ToRDO(item))
    End Function

    ''' <summary>
    ''' An item being written, not one that was sent or received.
    ''' </summary>
    Public Shared Function IsComposedItem(item As Object) As Boolean
        ' Sent is False for a draft or a new message, and True for both received and sent mail, so
        ' both of those return False here.
        Return Not item.Sent
    End Function

    ''' <summary>
    ''' Items in Drafts, Outbox, Deleted Items or Junk get no defender check. A folder the profile
    ''' lacks (a store without Junk) forbids nothing.
    ''' </summary>
    Public Shared Function IsForbiddenFolder(item As Object) As Boolean
        ' The item's containing folder is compared with each default folder in turn, and the first
        ' match returns True. Session.CompareEntryIDs is used instead of string equality because
        ' two entry IDs for the same MAPI object can differ as strings.
        Dim folderId As String = item.Parent.EntryID
        For Each kind In {Outlook.OlDefaultFolders.olFolderDrafts, Outlook.OlDefaultFolders.olFolderOutbox, Outlook.OlDefaultFolders.olFolderDeletedItems, Outlook.OlDefaultFolders.olFolderJunk}
            Try
                If CompareEntryIDs(folderId, App.Session.GetDefaultFolder(kind).EntryID) Then Return True
            Catch ex As System.Runtime.InteropServices.COMException
            End Try
        Next
        Return False
    End Function

    Public Shared Function isPrimaryAccountFolder(item As Object, primaryStoreEntryID As String) As Boolean
        Return CompareEntryIDs(item.Parent.StoreID, primaryStoreEntryID)
    End Function

    ''' <summary>
    ''' A null or empty ID returns False before Outlook is called. So CompareEntryIDs("", "") is
    ''' False, and a missing store or folder ID never counts as a match.
    ''' </summary>
    Public Shared Function CompareEntryIDs(firstId As String, secondId As String) As Boolean
        If String.IsNullOrEmpty(firstId) OrElse String.IsNullOrEmpty(secondId) Then Return False
        Return App.Session.CompareEntryIDs(firstId, secondId)
    End Function
#End Region

#Region "Hidden folder"
    ''' <summary>
    ''' The folder is looked up again on every call from the IDs held in MAPIManager.Context.
    ''' Nothing is cached, so a change to those IDs takes effect on the next call.
    ''' </summary>
    Private Shared Function HiddenFolder() As Outlook.Folder
        Return App.Session.GetFolderFromID(MAPIManager.Context.OfflineSendFolderID, MAPIManager.Context.OfflineSendStoreID)
    End Function

    ''' <summary>
    ''' Marks the item for the offline send daemon and moves it into its folder.
    ''' </summary>
    Public Shared Sub MoveItemToHiddenFolder(item As Object)
        ' AddUserProperty saves the item before the Move, so the item reaches the hidden folder
        ' already carrying the marker.
        AddUserProperty(item, Consts.UP_OfflineSentItem_Marker, "True")
        item.Move(HiddenFolder())
    End Sub

    Public Shared Sub CloseInlineResponseAndMoveItemToHiddenFolder(item As Object)
        ' olSave keeps the inline response's content when it is closed. The close has to come
        ' first so the saved item can then be marked and moved.
        item.Close(Outlook.OlInspectorClose.olSave)
        MoveItemToHiddenFolder(item)
    End Sub

    Public Shared Function AreAnyItemsInHiddenFolders(app As Outlook._Application) As Boolean
        ' Counts every item in the hidden folder, whatever its type. Any item still waiting there
        ' gives True.
        Return HiddenFolder().Items.Count > 0
    End Function

    ''' <summary>
    ''' True when the user chooses to keep Outlook open.
    ''' </summary>
    Public Shared Function ShowMessageBoxBeforeClosing(app As Outlook._Application) As Boolean
        ' Cancel maps to True, meaning keep Outlook open. OK gives False, and closing carries on.
        Return ZenbetraMessageBox(Consts.MSG_BOX_MESSAGE, MsgBoxStyle.OkCancel, Consts.Zenbetra) = MsgBoxResult.Cancel
    End Function

    Public Shared Sub ForceReleaseAllCOMObjects()
        ' The first collection queues the finalizers of unreachable COM wrappers. Waiting lets
        ' those finalizers release their COM references, and the second collection reclaims what
        ' they freed.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
#End Region

#Region "Windows"
    Public Shared Function GetExplorersCount() As Integer
        Return App.Explorers.Count
    End Function

    ''' <summary>
    ''' Counts only explorer windows. Open inspectors do not make this True.
    ''' </summary>
    Public Shared Function IsAnyExplorerOpened() As Boolean
        Return GetExplorersCount() > 0
    End Function

    Public Shared Function IsValidWindow(window As Object) As Boolean
        Return TypeOf window Is Outlook.Explorer OrElse TypeOf window Is Outlook.Inspector
    End Function

    Public Shared Function IsInExplorerView(window As Object) As Boolean
        Return TypeOf window Is Outlook.Explorer
    End Function

    Public Shared Function IsInlineResponseActive(explorer As Object) As Boolean
        ' The TypeOf test short-circuits, so an inspector or Nothing returns False without
        ' ActiveInlineResponse being read.
        Return TypeOf explorer Is Outlook.Explorer AndAlso explorer.ActiveInlineResponse IsNot Nothing
    End Function

    Public Shared Function IsInlineResponseOpenedForMail() As Boolean
        ' Returns False when no explorer is active. When no inline response is open, TypeOf
        ' Nothing is False as well.
        Return App.ActiveExplorer IsNot Nothing AndAlso TypeOf App.ActiveExplorer.ActiveInlineResponse Is Outlook.MailItem
    End Function

    Public Shared Function IsInlineResponseOpenedForMeeting() As Boolean
        Return App.ActiveExplorer IsNot Nothing AndAlso TypeOf App.ActiveExplorer.ActiveInlineResponse Is Outlook.MeetingItem
    End Function

    Public Shared Function IsInlineResponseOpenedForWindow(window As Object, inlineResponses As Dictionary(Of Integer, Outlook.MailItem)) As Boolean
        ' The dictionary is keyed by the same integer handle that GetWindowID returns. A Nothing
        ' dictionary gives False instead of throwing.
        Return inlineResponses IsNot Nothing AndAlso inlineResponses.ContainsKey(GetWindowID(window))
    End Function

    Public Shared Function GetWindowID(window As Object) As Integer
        ' IntPtr.ToInt32 throws OverflowException in a 64-bit process when the handle value does
        ' not fit in 32 bits.
        Return AddinModule.CurrentInstance.GetOutlookWindowHandle(window).ToInt32()
    End Function

    Public Shared Function IsPrimaryAccountExplorer(explorer As Object, primaryStoreEntryID As String) As Boolean
        Return CompareEntryIDs(explorer.CurrentFolder.StoreID, primaryStoreEntryID)
    End Function

    Public Shared Function IsRootFolderOpened(explorer As Object) As Boolean
        ' The current folder is compared with the root folder of its own store, so this is True
        ' only when the top of the mailbox is selected.
        Dim folder = explorer.CurrentFolder
        Return CompareEntryIDs(folder.EntryID, folder.Store.GetRootFolder().EntryID)
    End Function

    Public Shared Sub GetActiveWindowHandle(ByRef handle As IntPtr)
        ' The handle is returned through the ByRef argument. GetParentWin32Window relies on this.
        handle = AddinModule.CurrentInstance.GetOutlookWindowHandle(App.ActiveWindow())
    End Sub

    ''' <summary>
    ''' Shows the item in its own window and gives back that window's handle.
    ''' </summary>
    Public Shared Sub ShowMessage(ByRef handle As IntPtr, entryID As String, storeID As String)
        ' The item is opened from both its entry ID and its store ID. Display creates its
        ' inspector, and that inspector's window handle is what the caller gets back.
        Dim item = App.Session.GetItemFromID(entryID, storeID)
        item.Display()
        handle = AddinModule.CurrentInstance.GetOutlookWindowHandle(item.GetInspector)
    End Sub

    Public Shared Function GetParentWin32Window() As System.Windows.Forms.IWin32Window
        Dim handle As IntPtr
        GetActiveWindowHandle(handle)
        ' Wraps the active Outlook window's handle as an IWin32Window. If no window is active,
        ' whatever handle GetOutlookWindowHandle returns is wrapped as it is.
        Return New WindowHandle(handle)
    End Function
#End Region

End Class
