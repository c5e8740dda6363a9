' Runs a background loop that sends mail parked in a "Zenbetra Scanning" subfolder of Drafts once
' the machine is online. It first finds or creates that folder and records its folder and store
' entry IDs and the machine GUID on MAPIManager.Context. Each pass then waits for connectivity and
' takes the items that carry the OfflineSentItem text property. An item marked with another
' machine's GUID is moved back to Drafts with a prompt. Otherwise it is checked by
' MultithreadedChecker and either sent or returned to Drafts. Unmarked, unsubmitted items are then
' swept back to Drafts with the same prompt, and all Outlook UI work is marshalled to the UI
' thread under one lock.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Threading.Tasks
Imports Redemption
Imports Zenbetra.Common.Windows
Imports Zenbetra.MAPI
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' Holds no state of its own: everything Run shares between passes lives on MAPIManager.Context and
''' AddinModule.CurrentInstance.
''' </summary>
Public Class OfflineSendDaemon

    ''' <summary>
    ''' The parameter, when given, must be a boxed CancellationToken. When it is Nothing the token
    ''' keeps its default value, which never reports cancellation, so the loop runs until an
    ''' exception escapes.
    ''' </summary>
    Public Shared Async Sub Run(parameter As Object)

        ' Every COM reference is declared at method scope so that the matching Finally blocks can
        ' release it even when an exception skips the code that would have used it.
        Dim rdoSendFolder As RDOFolder2 = Nothing
        Dim rdoDraftsFolder As RDOFolder = Nothing
        Dim rdoFolders As RDOFolders = Nothing
        Dim rdoItemsToProcess As RDOItems = Nothing
        Dim rdoLeftItemsToProcess As RDOItems = Nothing
        Dim rdoTargetItems As RDOItems = Nothing
        Dim rdoLeftItems As RDOItems = Nothing

        Try

            Dim token As CancellationToken

            If parameter IsNot Nothing Then
                token = CType(parameter, CancellationToken)
            End If

            ' The folder chain is resolved once per call to Run and reused by every pass. The
            ' drafts folder is also the destination for every item moved back out of the scanning
            ' folder.
            rdoDraftsFolder = MAPIManager.RdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderDrafts)
            rdoFolders = rdoDraftsFolder.Folders
            ' Returns Nothing when no subfolder of that name exists, which is the case the next
            ' block handles by creating it.
            rdoSendFolder = CType(rdoFolders.Item("Zenbetra Scanning"), RDOFolder2)

            ' A DASL property name built from the same GUID and name that the creation branch
            ' registers as a folder field; the 0000001f suffix marks a string-typed property, so
            ' "is not NULL" and "is NULL" split marked items from unmarked ones.
            Dim szFind As String = """http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/" & "OfflineSentItem" & "/0000001f"""

            ' The field is registered only when the folder is created here. A folder that already
            ' exists is assumed to have it, and a failed creation is only logged.
            If rdoSendFolder Is Nothing Then
                Dim rdoFolderFields As RDOFolderFields = Nothing
                Dim folderField As RDOFolderField = Nothing
                Try

                    rdoSendFolder = CType(rdoFolders.Add("Zenbetra Scanning", rdoDefaultFolders.olFolderDrafts), RDOFolder2)
                    rdoFolderFields = rdoSendFolder.FolderFields
                    folderField = rdoFolderFields.Add("OfflineSentItem", rdoUserPropertyType.olText, "{00020329-0000-0000-C000-000000000046}")
                Catch ex As Exception
                    My.LogManager.Local.Error(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
                Finally
                    ' Field and field-collection references are released whether creation
                    ' succeeded or not; the folder itself stays alive for the rest of Run.
                    If folderField IsNot Nothing Then
                        Marshal.ReleaseComObject(folderField)
                        folderField = Nothing
                    End If

                    If rdoFolderFields IsNot Nothing Then
                        Marshal.ReleaseComObject(rdoFolderFields)
                        rdoFolderFields = Nothing
                    End If
                End Try

            End If

            ' Writes True, through the folder's default indexer, to the property with this numeric
            ' tag on every start, whether the folder was found or just created. If the folder
            ' could not be found or created, rdoSendFolder is still Nothing here and the outer
            ' handler logs the error and ends Run.
            rdoSendFolder(284426251) = True

            ' Publishing the entry ID and store ID lets other code on MAPIManager.Context identify
            ' this folder without holding a COM reference to it.
            MAPIManager.Context.OfflineSendFolderID = rdoSendFolder.EntryID

            MAPIManager.Context.OfflineSendStoreID = rdoSendFolder.StoreID

            ' The GUID is filled only when blank, so a value already set on the context is kept
            ' and compared against each item's MachineGuid property below.
            If String.IsNullOrWhiteSpace(MAPIManager.Context.MachineGUID) Then
                MAPIManager.Context.MachineGUID = Helper.GetMachineGuid()
            End If

            ' One iteration is one full pass: wait for connectivity, send or return marked items,
            ' sweep unmarked ones, then idle while background checking is off.
            While Not token.IsCancellationRequested

                ' needToWait becomes True once any item goes down the send path in this pass, and
                ' it triggers the sync-timer message after the item loop.
                Dim needToWait As Boolean = False
                Dim counter As Integer = 1

                ' A Nothing value of IsInternetAvailable (status not known yet) counts as offline,
                ' as does an offline RDO session.
                While InternetConnectionWatcher.IsInternetAvailable Is Nothing OrElse Not InternetConnectionWatcher.IsInternetAvailable OrElse MAPIManager.RdoSession.Offline
                    ' Each wait lasts up to 30 s unless the connection event is signalled.
                    ' Starting from counter 1, the full check runs after the 11th wait and then
                    ' after every 10 further waits, so about every five minutes if nothing
                    ' signals.
                    AddinModule.CurrentInstance.ConnectionManualEvent.WaitOne(TimeSpan.FromSeconds(30), True)
                    If counter > 10 Then
                        InternetConnectionWatcher.Instance.CheckForInternetConnection(InternetConnectionCheckOptions.Everything)
                        counter = 1
                    End If

                    counter += 1
                End While

                ' When the add-in has not started, the pass is skipped and the outer loop begins
                ' again.
                If Not AddinModule.CurrentInstance.Started Then Continue While

                Dim rdoDraft As RDOMail = Nothing

                Try

                    ' A send that moves an item here after this sets the event again (message
                    ' Calendar_Item_Sending).
                    AddinModule.CurrentInstance.OfflineSendStartedManualEvent.Reset()
                    ' A fresh Items collection is taken on each pass so items moved in since the
                    ' last pass are seen. The Finally of this Try releases it and the restricted
                    ' view.
                    rdoItemsToProcess = rdoSendFolder.Items
                    ' Only marked items, those whose OfflineSentItem property is set, are taken by
                    ' this restriction.
                    rdoTargetItems = rdoItemsToProcess.Restrict(szFind & " is not NULL")

                    ' A folder with no marked item makes the worker wait up to 30 s for the start
                    ' signal, which throttles the loop when there is nothing to send.
                    If rdoTargetItems.Count = 0 Then
                        AddinModule.CurrentInstance.OfflineSendStartedManualEvent.WaitOne(TimeSpan.FromSeconds(30), True)
                    End If

                    ' The count is read again after the optional wait, so items that arrived
                    ' during the 30 s are included.
                    My.LogManager.Local.Debug("Target items count - " & rdoTargetItems.Count)

                    ' Counts down so that moving an item out of the restricted collection does not
                    ' shift the indexes still to be visited. For example, with 3 items, index 3 is
                    ' handled first, then 2, then 1.
                    For i = rdoTargetItems.Count To 1 Step -1
                        ' The connectivity check is repeated before every item because a send can
                        ' take long enough for the connection to drop; this wait uses 5 s steps,
                        ' so the full check runs about every 50 s.
                        counter = 1

                        While InternetConnectionWatcher.IsInternetAvailable Is Nothing OrElse Not InternetConnectionWatcher.IsInternetAvailable OrElse MAPIManager.RdoSession.Offline
                            AddinModule.CurrentInstance.ConnectionManualEvent.WaitOne(TimeSpan.FromSeconds(5), True)
                            If counter > 10 Then
                                InternetConnectionWatcher.Instance.CheckForInternetConnection(InternetConnectionCheckOptions.Everything)
                                counter = 1
                            End If

                            counter += 1
                        End While

                        Dim rdoItemsToCheck As RDOMail = Nothing

                        Try

                            ' rdoDraft is shared with the outer Finally, which releases it if an
                            ' exception leaves this loop early.
                            rdoDraft = rdoTargetItems.Item(i)

                            ' ckeckRes starts False and is read after CheckEmail: False leads to
                            ' the send path, True to the return-to-Drafts path.
                            Dim ckeckRes As Boolean = False

                            ' A missing property also fails this comparison, so unmarked or
                            ' foreign items take the prompt path.
                            If MAPIManager.Context.MachineGUID <> RDOHelper.GetUserProperty(rdoDraft, "MachineGuid") Then
                                ' If the item doesn't have the machine GUID user property, it means that the item was sent from another user computer.
                                Dim rdoOutbox As RDOStore = Nothing
                                Try
                                    ' Move returns the item as it now exists in Drafts. It is
                                    ' saved and its new entry ID and store entry ID are read,
                                    ' because those are the values handed to
                                    ' COMHelper.ShowMessage.
                                    rdoItemsToCheck = rdoDraft.Move(rdoDraftsFolder)
                                    rdoItemsToCheck.Save()
                                    Dim lpEntryID As String = rdoItemsToCheck.EntryID
                                    rdoOutbox = rdoItemsToCheck.Store
                                    Dim outboxEntryID As String = rdoOutbox.EntryID
                                    Dim hWindow As IntPtr = IntPtr.Zero
                                    ' Evaluated on the worker's own thread before marshalling; the
                                    ' lambda runs on the UI thread, so it must use this captured
                                    ' value rather than test the thread itself.
                                    Dim isUIThread As Boolean = (WindowsAPIManager.UIContext.MainThreadID = Thread.CurrentThread.ManagedThreadId)

                                    ' The lock serializes this block with the other users of the
                                    ' UI context's sync object. Context.Send blocks the worker
                                    ' until the lambda has finished, so the prompt is modal to
                                    ' this loop.
                                    SyncLock WindowsAPIManager.UIContext.SyncObject
                                        Try
                                            WindowsAPIManager.UIContext.Context.Send(Sub(state As Object)
                                                                                         Try
                                                                                             ' When the worker already is the UI thread, only the
                                                                                             ' active window handle is fetched; otherwise
                                                                                             ' ShowMessage receives the handle with the entry IDs
                                                                                             ' of the moved item.
                                                                                             If isUIThread Then
                                                                                                 COMHelper.GetActiveWindowHandle(hWindow)
                                                                                             Else
                                                                                                 COMHelper.ShowMessage(hWindow, lpEntryID, outboxEntryID)
                                                                                             End If

                                                                                             createLogEntry(Zenbetra.Common.Logging.LogEntryType.Event, "Before a retry message box is displayed.", "", Nothing, "", "")
                                                                                             ' Retry sends whatever item is current in the active
                                                                                             ' inspector at that moment; Cancel does nothing
                                                                                             ' further, leaving the item in Drafts.
                                                                                             Select Case Module1.ZenbetraMessageBox("Zenbetra was unable to find the unique ID for this email indicating that you sent it from this machine, please confirm if you would still like to send it.", MsgBoxStyle.RetryCancel, "Zenbetra")
                                                                                                 Case MsgBoxResult.Retry
                                                                                                     Try
                                                                                                         AddinModule.CurrentInstance.OutlookApp.ActiveInspector().CurrentItem.Send()
                                                                                                     Catch ex As Exception
                                                                                                         My.LogManager.Local.Error(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
                                                                                                     End Try
                                                                                             End Select
                                                                                         Catch ex As Exception
                                                                                             My.LogManager.Local.Error(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
                                                                                         End Try
                                                                                     End Sub, Nothing)
                                        Catch ex As InvalidAsynchronousStateException
                                            My.LogManager.Local.Error(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
                                        End Try
                                    End SyncLock

                                    ' Skips the check and send for this item. The Finally still
                                    ' runs and releases the draft, the moved copy and the store.
                                    Continue For
                                Catch ex As Exception
                                    My.LogManager.Local.Error(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
                                Finally
                                    If rdoOutbox IsNot Nothing Then
                                        Marshal.ReleaseComObject(rdoOutbox)
                                        rdoOutbox = Nothing
                                    End If

                                    If rdoDraft IsNot Nothing Then
                                        Marshal.ReleaseComObject(rdoDraft)
                                        rdoDraft = Nothing
                                    End If

                                    If rdoItemsToCheck IsNot Nothing Then
                                        Marshal.ReleaseComObject(rdoItemsToCheck)
                                        rdoItemsToCheck = Nothing
                                    End If
                                End Try
                            End If

                            ' The token is passed on, so cancellation can reach the check as well
                            ' as this loop.
                            MultithreadedChecker.CheckEmail(rdoDraft, ckeckRes, False, token)

                            If ckeckRes = False Then
                                ' The entry ID is read on the worker thread so the UI lambda only
                                ' needs to compare strings, not touch the RDO object.
                                Dim entryId As String = rdoDraft.EntryID

                                Try
                                    SyncLock WindowsAPIManager.UIContext.SyncObject
                                        Try
                                            WindowsAPIManager.UIContext.Context.Send(Sub(state As Object)
                                                                                         Dim inspector As Outlook.Inspector = Nothing
                                                                                         Dim currentItem As Object = Nothing
                                                                                         Try
                                                                                             inspector = AddinModule.CurrentInstance.OutlookApp.ActiveInspector()
                                                                                             If inspector IsNot Nothing Then
                                                                                                 currentItem = inspector.CurrentItem
                                                                                                 Dim mailItem As Outlook.MailItem = TryCast(currentItem, Outlook.MailItem)
                                                                                                 ' If the active inspector shows a mail item with a
                                                                                                 ' different entry ID, the lambda returns and leaves
                                                                                                 ' it open. If it shows this draft, execution reaches
                                                                                                 ' Close with olSave. An inspector showing some other
                                                                                                 ' item type passes all three tests and is closed
                                                                                                 ' too.
                                                                                                 If mailItem IsNot Nothing AndAlso mailItem.EntryID <> entryId Then
                                                                                                     Return
                                                                                                 End If
                                                                                                 Dim appointmentItem As Outlook.AppointmentItem = TryCast(currentItem, Outlook.AppointmentItem)
                                                                                                 If appointmentItem IsNot Nothing AndAlso appointmentItem.EntryID <> entryId Then
                                                                                                     Return
                                                                                                 End If
                                                                                                 Dim meetingItem As Outlook.MeetingItem = TryCast(currentItem, Outlook.MeetingItem)
                                                                                                 If meetingItem IsNot Nothing AndAlso meetingItem.EntryID <> entryId Then
                                                                                                     Return
                                                                                                 End If
                                                                                                 inspector.Close(Outlook.OlInspectorClose.olSave)
                                                                                             End If
                                                                                         Catch ex As Exception
                                                                                             My.LogManager.Local.Error(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
                                                                                         Finally
                                                                                             ' The current item and inspector are released on the
                                                                                             ' UI thread inside the lambda, the same thread that
                                                                                             ' obtained them.
                                                                                             If currentItem IsNot Nothing Then
                                                                                                 Marshal.ReleaseComObject(currentItem)
                                                                                                 currentItem = Nothing
                                                                                             End If

                                                                                             If inspector IsNot Nothing Then
                                                                                                 Marshal.ReleaseComObject(inspector)
                                                                                                 inspector = Nothing
                                                                                             End If
                                                                                         End Try
                                                                                     End Sub, Nothing)
                                        Catch ex As InvalidAsynchronousStateException
                                            My.LogManager.Local.Error(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
                                        End Try
                                    End SyncLock

                                    ' User properties are stripped before the item is sent or
                                    ' moved, so the Send or Move below acts on the stripped item.
                                    RDOHelper.RemoveUserProperties(rdoDraft)
                                    ' If the item is an appointment item, we need call the Send method instead of moving it to Outbox.
                                    If RDOHelper.IsAppoinmentItem(rdoDraft) Or RDOHelper.IsMeetingItem(rdoDraft) Then
                                        ' Call the Send RDO method. Send method will move the item to the Outbox
                                        My.LogManager.Local.Debug("Before calling the Send method for a meeting request.")
                                        rdoDraft.Send()
                                        My.LogManager.Local.Debug("After calling the Send method for a meeting request.")
                                    Else
                                        ' For plain mail the item is first moved, and Send is
                                        ' called on the returned Outbox copy. If MoveToOutbox
                                        ' returns Nothing, no Send happens and the item is not
                                        ' retried in this pass.
                                        rdoItemsToCheck = RDOHelper.MoveToOutbox(rdoDraft)

                                        ' Call the Send RDO method.
                                        If rdoItemsToCheck IsNot Nothing Then
                                            My.LogManager.Local.Debug("Before calling the Send method for a mail item.")
                                            rdoItemsToCheck.Send()
                                            My.LogManager.Local.Debug("After calling the Send method for a mail item.")
                                        End If

                                    End If

                                    SyncLock WindowsAPIManager.UIContext.SyncObject
                                        Try
                                            WindowsAPIManager.UIContext.Context.Send(Sub(state As Object)
                                                                                         Dim outlookSession As Outlook.NameSpace = Nothing
                                                                                         Try
                                                                                             My.LogManager.Local.Debug("Before calling the SendAndRecieve method")
                                                                                             outlookSession = AddinModule.CurrentInstance.OutlookApp.Session
                                                                                             ' False passes showProgressDialog as False, so
                                                                                             ' Outlook runs send and receive without its progress
                                                                                             ' window. It runs once for each item sent.
                                                                                             outlookSession.SendAndReceive(False)
                                                                                             My.LogManager.Local.Debug("After calling the SendAndRecieve method")
                                                                                         Catch ex As Exception
                                                                                             My.LogManager.Local.Error(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
                                                                                         Finally
                                                                                             If outlookSession IsNot Nothing Then
                                                                                                 Marshal.ReleaseComObject(outlookSession)
                                                                                                 outlookSession = Nothing
                                                                                             End If
                                                                                         End Try
                                                                                     End Sub, Nothing)
                                        Catch ex As InvalidAsynchronousStateException
                                            My.LogManager.Local.Error(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
                                        End Try
                                    End SyncLock

                                    ' Records that at least one item was sent in this pass.
                                    If Not needToWait Then
                                        needToWait = True
                                    End If

                                Catch ex As Exception
                                    ' A failure anywhere in the send path is logged here. The
                                    ' item's references are still released by the enclosing
                                    ' Finally and the loop moves to the next index.
                                    My.LogManager.Local.Error(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
                                End Try
                            Else

                                My.LogManager.Local.Debug("Moving item to the Drafts folder back")
                                RDOHelper.RemoveUserProperties(rdoDraft)
                                ' If the item is not an appointment item, we move it back to Drafts
                                If Not RDOHelper.IsAppoinmentItem(rdoDraft) Then
                                    ' The moved item is kept in rdoItemsToCheck so the Finally
                                    ' below releases it along with the original reference.
                                    rdoItemsToCheck = rdoDraft.Move(rdoDraftsFolder)
                                End If

                            End If


                        Catch ex As Exception
                            ' Logs and continues with the next lower index; one bad item does not
                            ' stop the pass.
                            My.LogManager.Local.Error(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
                        Finally
                            If rdoDraft IsNot Nothing Then
                                Marshal.ReleaseComObject(rdoDraft)
                                rdoDraft = Nothing
                            End If

                            If rdoItemsToCheck IsNot Nothing Then
                                Marshal.ReleaseComObject(rdoItemsToCheck)
                                rdoItemsToCheck = Nothing
                            End If
                        End Try

                    Next

                    ' The message is sent once per pass, however many items were sent.
                    If needToWait Then
                        AddinModule.CurrentInstance.SendMessage(AddinModuleMessages.RunSendRecieveEmailSyncTimer)
                    End If

                    ' Same 30 s connectivity wait as at the start of the pass. counter continues
                    ' from the value left by the last item's wait loop.
                    While InternetConnectionWatcher.IsInternetAvailable Is Nothing OrElse Not InternetConnectionWatcher.IsInternetAvailable OrElse MAPIManager.RdoSession.Offline
                        AddinModule.CurrentInstance.ConnectionManualEvent.WaitOne(TimeSpan.FromSeconds(30), True)
                        If counter > 10 Then
                            InternetConnectionWatcher.Instance.CheckForInternetConnection(InternetConnectionCheckOptions.Everything)
                            counter = 1
                        End If

                        counter += 1
                    End While

                    ' The folder is read again after the sends and moves above, so the sweep sees
                    ' what remains now.
                    rdoLeftItemsToProcess = rdoSendFolder.Items
                    ' Unmarked items, those without OfflineSentItem, are the ones the sweep
                    ' handles.
                    rdoLeftItems = rdoLeftItemsToProcess.Restrict(szFind & " is NULL")

                    My.LogManager.Local.Debug("Left items count - " & rdoLeftItems.Count)

                    ' This loop makes one pass over the items that remain, unless cancellation is
                    ' requested; items still left are taken up again on the next outer pass.
                    While Not token.IsCancellationRequested And rdoLeftItems.Count > 0

                        Dim rdoTrashFolder2 As RDOMail = Nothing

                        Try

                            For i = rdoLeftItems.Count To 1 Step -1

                                rdoDraft = rdoLeftItems.Item(i)
                                ' Items already submitted are only released, not moved, so
                                ' anything Outlook is already sending is left alone.
                                If Not rdoDraft.Submitted Then
                                    My.LogManager.Local.Debug("Swiping the heap: item ID - " & rdoDraft.EntryID)
                                    Dim outlookOutboxToSend As RDOStore = Nothing
                                    Try
                                        ' Same move, save and prompt sequence as the foreign-GUID
                                        ' case above; rdoTrashFolder2 holds the moved mail item,
                                        ' not a folder.
                                        rdoTrashFolder2 = rdoDraft.Move(rdoDraftsFolder)
                                        rdoTrashFolder2.Save()
                                        Dim lpEntryID As String = rdoTrashFolder2.EntryID
                                        outlookOutboxToSend = rdoTrashFolder2.Store
                                        Dim outboxEntryID As String = outlookOutboxToSend.EntryID
                                        Dim hWindow As IntPtr = IntPtr.Zero
                                        Dim isUIThread As Boolean = (WindowsAPIManager.UIContext.MainThreadID = Thread.CurrentThread.ManagedThreadId)

                                        SyncLock WindowsAPIManager.UIContext.SyncObject
                                            Try
                                                WindowsAPIManager.UIContext.Context.Send(Sub(state As Object)
                                                                                             Try
                                                                                                 If isUIThread Then
                                                                                                     COMHelper.GetActiveWindowHandle(hWindow)
                                                                                                 Else
                                                                                                     COMHelper.ShowMessage(hWindow, lpEntryID, outboxEntryID)
                                                                                                 End If

                                                                                                 createLogEntry(Zenbetra.Common.Logging.LogEntryType.Event, "Before a retry message box is displayed.", "", Nothing, "", "")
                                                                                                 Select Case Module1.ZenbetraMessageBox("Zenbetra was unable to find the unique ID for this email indicating that you sent it from this machine, please confirm if you would still like to send it.", MsgBoxStyle.RetryCancel, "Zenbetra")
                                                                                                     Case MsgBoxResult.Retry
                                                                                                         Try
                                                                                                             AddinModule.CurrentInstance.OutlookApp.ActiveInspector().CurrentItem.Send()
                                                                                                         Catch ex As Exception
                                                                                                             My.LogManager.Local.Error(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
                                                                                                         End Try
                                                                                                 End Select
                                                                                             Catch ex As Exception
                                                                                                 My.LogManager.Local.Error(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
                                                                                             End Try
                                                                                         End Sub, Nothing)
                                            Catch ex As InvalidAsynchronousStateException
                                                My.LogManager.Local.Error(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
                                            End Try
                                        End SyncLock
                                    Catch ex As Exception
                                        My.LogManager.Local.Error(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
                                    Finally
                                        If outlookOutboxToSend IsNot Nothing Then
                                            Marshal.ReleaseComObject(outlookOutboxToSend)
                                            outlookOutboxToSend = Nothing
                                        End If

                                        If rdoTrashFolder2 IsNot Nothing Then
                                            Marshal.ReleaseComObject(rdoTrashFolder2)
                                            rdoTrashFolder2 = Nothing
                                        End If
                                    End Try
                                End If

                                ' Each item reference is released inside the loop, whether or not
                                ' it was moved, so references do not build up over a long sweep.
                                If rdoDraft IsNot Nothing Then
                                    Marshal.ReleaseComObject(rdoDraft)
                                    rdoDraft = Nothing
                                End If
                            Next

                        Catch ex As Exception
                            My.LogManager.Local.Error(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
                        Finally
                            ' Catches the reference left behind when an exception stops the sweep
                            ' part way.
                            If rdoDraft IsNot Nothing Then
                                Marshal.ReleaseComObject(rdoDraft)
                                rdoDraft = Nothing
                            End If

                            If rdoTrashFolder2 IsNot Nothing Then
                                Marshal.ReleaseComObject(rdoTrashFolder2)
                                rdoTrashFolder2 = Nothing
                            End If

                        End Try

                        ' Leaves after one pass even when items remain; see the comment above the
                        ' loop.
                        Exit While

                    End While

                    ' While background checking is disabled, the daemon idles in 60 s steps.
                    ' Cancellation is tested only between delays, so it is noticed up to a minute
                    ' late, and Exit Sub still runs the Finally blocks.
                    While Not AddinModule.CurrentInstance.IsBackGroundCheckEnabled

                        If token.IsCancellationRequested Then Exit Sub
                        Await Task.Delay(60000)

                    End While

                Catch ex As TaskCanceledException
                    Try
                        If ex.Task.IsCanceled Then
                            My.LogManager.Local.Info("Offline send daemon has just finished its work.")
                        End If
                    Catch e As Exception
                    End Try
                Catch ex As Exception
                    My.LogManager.Local.Error(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
                Finally
                    ' Runs at the end of every pass, so the Items collections and restricted views
                    ' taken in that pass never outlive it.
                    If rdoDraft IsNot Nothing Then
                        Marshal.ReleaseComObject(rdoDraft)
                        rdoDraft = Nothing
                    End If

                    If rdoTargetItems IsNot Nothing Then
                        Marshal.ReleaseComObject(rdoTargetItems)
                        rdoTargetItems = Nothing
                    End If

                    If rdoItemsToProcess IsNot Nothing Then
                        Marshal.ReleaseComObject(rdoItemsToProcess)
                        rdoItemsToProcess = Nothing
                    End If

                    If rdoLeftItemsToProcess IsNot Nothing Then
                        Marshal.ReleaseComObject(rdoLeftItemsToProcess)
                        rdoLeftItemsToProcess = Nothing
                    End If

                    If rdoLeftItems IsNot Nothing Then
                        Marshal.ReleaseComObject(rdoLeftItems)
                        rdoLeftItems = Nothing
                    End If

                End Try

            End While

        Catch ex As Exception
            ' Anything that escapes a pass, or the folder setup, ends Run after logging; nothing
            ' restarts the loop from here.
            My.LogManager.Local.Error(ex, String.Empty)
        Finally
            ' The folder references taken before the loop are released only here, once Run is
            ' ending.
            If rdoSendFolder IsNot Nothing Then
                Marshal.ReleaseComObject(rdoSendFolder)
                rdoSendFolder = Nothing
            End If

            If rdoFolders IsNot Nothing Then
                Marshal.ReleaseComObject(rdoFolders)
                rdoFolders = Nothing
            End If

            If rdoDraftsFolder IsNot Nothing Then
                Marshal.ReleaseComObject(rdoDraftsFolder)
                rdoDraftsFolder = Nothing
            End If

        End Try

    End Sub
End Class
