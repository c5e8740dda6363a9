' Processes the trigger actions attached to an uploaded email's status and to the buttons shown in
' the add-in's form region. HandleTriggerActionsAsync walks a list of actions and carries out the
' ones it knows: auto-forward compliance logging, a prohibition alert followed by deletion, and a
' phishing report. It removes those from the caller's list and returns whatever is left.
' HandleButtonTriggerActionsAsync finds the mail behind a clicked panel button, wraps it as a
' Redemption RDOMail and runs the button's actions through HandleTriggerActionsAsync. Only when no
' actions remain does it remove the button's filter trigger from the persisted status and refresh
' every open form region, and a shared processing flag keeps two clicks from running this flow at
' once.
Option Strict Off
Option Explicit On

Imports System
Imports AddinExpress.MSO
Imports AddinExpress.OL
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Zenbetra.Common.Logging
Imports System.Threading.Tasks
Imports Redemption
Imports Zenbetra.API.Model.Scribe.V1.Emails.Status
Imports System.Runtime.CompilerServices
Imports Zenbetra.Outlook.Objects
Imports Zenbetra.Common.Windows
Imports Zenbetra.API

Partial Public Class AddinModule
    Inherits ADXAddinModule

#Region "Code to handle triggerAction"

    ''' <summary>
    ''' Async function to handle trigger actions and return remaining trigger actions
    ''' </summary>
    ''' <param name="triggerActions">get Triggeractions in zenbetra email status</param>
    ''' <param name="mailItem">mail item need to open form</param>
    ''' <returns>HandleTriggerActionsAsync should be called for all uploaded emails regardless.
    ''' Useful to wrap so that errors won't block other functions from executing
    ''' The TriggerActions need to be processed because at launch we might need to display UI 
    ''' And CreateForm isn't the right action for this.</returns>
    Public Shared Async Function HandleTriggerActionsAsync(ByVal triggerActions As IList(Of TriggerAction), ByVal mailItem As RDOMail, Optional isManual As Boolean = False, Optional ByVal alert As AlertType = AlertType.MaliciousMailbox) As Task(Of IList(Of TriggerAction))

        Try
            ' Handled actions are collected here and removed after the loop, because removing from
            ' triggerActions while a For Each is enumerating it would invalidate the enumerator.
            Dim handledTriggerActions As New List(Of TriggerAction)

            For Each tA In triggerActions
                Select Case tA.Action
                    Case TriggerActionType.ShowTriggeredAutoForwardBanner
                        ' check compliance auto-forward
                        Dim complianceReport As Compliance = tA.Compliance
                        ' The log is sent only when the compliance report names at least one
                        ' recipient. The action counts as handled either way, so an empty To list
                        ' still removes it.
                        If complianceReport.To IsNot Nothing AndAlso complianceReport.To.Count > 0 Then
                            AutoForwardBackground.sendLog(mailItem, complianceReport, alert, True)
                        End If
                        handledTriggerActions.Add(tA)
                    Case TriggerActionType.SoftDeleteProhibitedMessage
                        Dim uniqueID As String
                        ' Send runs createProhibitionAlert on the UI synchronization context and
                        ' blocks until it returns, and the lock serializes callers of that shared
                        ' context. If the context can no longer accept work, the exception is
                        ' logged and the deletion below still runs.
                        SyncLock WindowsAPIManager.UIContext.SyncObject
                            Try
                                WindowsAPIManager.UIContext.Context.Send(Sub(state) createProhibitionAlert(CurrentInstance, mailItem), Nothing)
                            Catch ex As InvalidAsynchronousStateException
                                My.LogManager.Local.Error(ex, MethodBase.GetCurrentMethod().Name)
                            End Try
                        End SyncLock

                        ' The unique id is read before Delete so the trace entries can still name
                        ' the email after it has been removed.
                        uniqueID = PersistenceFactory.Instance.GetPersistenceHelper(mailItem).GetOrSetPersistedEmailData(mailItem, False).UniqueEmailId
                        ' Only HardDeleteEmails moves the item to Deleted Items; any other
                        ' DeleteMethod value falls through to a soft delete.
                        If tA.DeleteMethod = DeleteMethod.HardDeleteEmails Then
                            mailItem.Delete(redDeleteFlags.dfMoveToDeletedItems)
                            createLogEntry(LogEntryType.TraceEvent, "The item was moved to the Deleted Items folder", uniqueID, Nothing, "", "")
                        Else
                            mailItem.Delete(redDeleteFlags.dfSoftDelete)
                            createLogEntry(LogEntryType.TraceEvent, "The item was soft deleted", uniqueID, Nothing, "", "")
                        End If
                        handledTriggerActions.Add(tA)
                    Case TriggerActionType.ReportPhishing
                        ' The report starts on the thread pool and is not awaited, so this loop
                        ' continues at once and the outcome of sendLog is not observed here.
                        Task.Run(Async Function()
                                     AutoForwardBackground.sendLog(mailItem.EntryID, mailItem.Store.EntryID, Settings.MailiciousMailboxAlert, AlertType.MaliciousMailbox, True, True)
                                 End Function)
                        handledTriggerActions.Add(tA)

                    ' Undefined and DisplayToast do nothing and are not added to the handled list,
                    ' so they stay in the returned list and the caller sees a non-empty remainder.
                    Case TriggerActionType.Undefined

                    Case TriggerActionType.DisplayToast


                End Select
            Next

            ' This changes the caller's list in place, and the returned list is that same object.
            ' If an error is caught before this point, nothing is removed and the full list comes
            ' back.
            For Each handledAction In handledTriggerActions
                triggerActions.Remove(handledAction)
            Next
            createLogEntry(LogEntryType.DebugLog, "TriggerActions Finished", "", Nothing, "", "")
        Catch ex As Exception
            ' Only this message is rethrown, so the caller can repair the status. Every other
            ' error is logged and swallowed, and the partly processed list is returned.
            If ex.Message = "Responding to a non-existant email" Then
                Throw
            Else
                createLogEntry(LogEntryType.ErrorLog, "General error", "", ex, "", "")
            End If
        End Try

        ' Return remaining trigger actions
        Return triggerActions

    End Function
#End Region

#Region "HandleButtonTriggerActionsAsync"

    Public Async Sub HandleButtonTriggerActionsAsync(button As PanelButton, item As Object)
        ' This is to prevent the interactive part of the flow being run twice at the same time - see DEVT-1803
        If _buttonClickProcessing Then
            createLogEntry(LogEntryType.WarningLog, "Pane button press already being processed", "", Nothing, "", "")
            Return
        End If
        _buttonClickProcessing = True

        ' We've clicked a button, so execute all the trigger actions
        '' Get the necessary identifiers for the clicked mail

        Dim itemObj As Object = Nothing
        Dim inspector As Microsoft.Office.Interop.Outlook.Inspector = Nothing
        Dim explorer As Microsoft.Office.Interop.Outlook.Explorer = Nothing
        Dim selection As Microsoft.Office.Interop.Outlook.Selection = Nothing

        Dim mailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Dim emailGuid As String = String.Empty
        Dim rDOMail As Redemption.RDOMail = Nothing

        Dim triggerActions As IList(Of TriggerAction) = button.Actions
        Dim remainingTriggerActions As List(Of TriggerAction)
        Dim override As Boolean = False

        Dim defenderFormRegion As DefenderFormRegion

        Try
            createLogEntry(LogEntryType.TraceEvent, $"The following action was chosen on the UI: {button.Caption}", "", Nothing, "", "")

            ' The clicked collection item's current form is expected to be a DefenderFormRegion,
            ' which tells whether the button lives in an inspector or an explorer.
            defenderFormRegion = DirectCast(TryCast(item, ADXOlFormsCollectionItem).GetCurrentForm(), DefenderFormRegion)

            ' An inspector's open item takes priority. For an explorer, only the first selected
            ' item is used, since Outlook collections are 1-based.
            If defenderFormRegion.InspectorObj IsNot Nothing Then
                inspector = TryCast(defenderFormRegion.InspectorObj, Microsoft.Office.Interop.Outlook.Inspector)
                If inspector IsNot Nothing Then
                    itemObj = inspector.CurrentItem
                End If
            ElseIf defenderFormRegion.ExplorerObj IsNot Nothing Then
                explorer = TryCast(defenderFormRegion.ExplorerObj, Microsoft.Office.Interop.Outlook.Explorer)
                If explorer IsNot Nothing Then
                    selection = explorer.Selection
                    If selection IsNot Nothing Then
                        If selection.Count > 0 Then
                            itemObj = selection.Item(1)
                        End If
                    End If
                End If
            End If

            ' Items that are not mail leave mailItem as Nothing, and then the whole action block
            ' is skipped apart from the final debug log.
            mailItem = TryCast(itemObj, Microsoft.Office.Interop.Outlook.MailItem)
            If mailItem IsNot Nothing Then
                emailGuid = mailItem.EntryID

                rDOMail = CType(Zenbetra.MAPI.MAPIManager.RdoSession.GetRDOObjectFromOutlookObject(mailItem,
                                                                                      System.Reflection.Missing.Value), RDOMail)

                remainingTriggerActions = Nothing

                Try
                    ' override starts as True when the button asks for a prohibited-message
                    ' deletion, and is cleared again after the call if that action came back
                    ' unhandled. While it stays True the mail has been deleted, so the status and
                    ' form updates below are skipped.
                    For Each tA In triggerActions
                        If tA.Action = TriggerActionType.SoftDeleteProhibitedMessage Then
                            override = True
                            Exit For
                        End If
                    Next

                    ' HandleTriggerActionsAsync hands back the list it received, so the result is
                    ' button.Actions with the handled entries removed.
                    remainingTriggerActions = CType(Await HandleTriggerActionsAsync(triggerActions, rDOMail, True), List(Of TriggerAction))

                    For Each tA In remainingTriggerActions
                        If tA.Action = TriggerActionType.SoftDeleteProhibitedMessage Then
                            override = False
                            Exit For
                        End If
                    Next
                Catch ex As Exception
                    ' For a mail the service no longer recognises, the local status is deleted and
                    ' the mail is queued for re-upload before rethrowing. The outer Catch then
                    ' logs the error, and the Finally block releases the COM objects.
                    If ex.Message = "Responding to a non-existant email" Then
                        PersistenceFactory.Instance.GetPersistenceHelper(mailItem).DeleteTsEmailStatus(mailItem)
                        reuploadEmails(New List(Of String) From {emailGuid}, True, True)
                        CurrentInstance.SendMessage(AddinModuleMessages.ShowNonexistantMessageActionResponse)
                        Throw
                    Else
                        createLogEntry(LogEntryType.ErrorLog, "Unhandled error calling HandleTriggerActionsAsync", "", ex, "", "")
                    End If
                End Try

                ' Update the status based on the trigger actions that have been done and need to be removed/saved
                ' Defer to overlay to agree status that should be set so that email does not re-upload to fill gap

                Dim persistence As IPersistence = PersistenceFactory.Instance.GetPersistenceHelper(mailItem)
                Dim currentStatus As EmailStatus = persistence.GetTsEmailStatus(mailItem)
                Dim updateStatus = True
                ' Any remaining action blocks the status update. For example, a button with
                ' ShowTriggeredAutoForwardBanner and DisplayToast leaves DisplayToast behind, so
                ' Count is 1 and the filter trigger stays. If the call raised any other error,
                ' remainingTriggerActions is still Nothing and the update goes ahead.
                If remainingTriggerActions IsNot Nothing AndAlso
                    remainingTriggerActions.Count > 0 Then
                    updateStatus = False
                End If

                If Not override Then
                    If updateStatus Then
                        Dim filterTrigger As FilterTrigger = Nothing
                        ' The button's LogId is converted to Double to compare with each trigger's
                        ' LogId. The loop does not stop at a match, so when several triggers
                        ' match, the last one is removed.
                        If currentStatus.FilterTriggers.Count > 0 Then
                            For Each trigger In currentStatus.FilterTriggers
                                If trigger.LogId = CDbl(button.LogId) Then
                                    filterTrigger = trigger
                                End If
                            Next
                        End If

                        If filterTrigger IsNot Nothing Then
                            createLogEntry(LogEntryType.DebugLog, $"Removing trigger {filterTrigger.LogId}", "", Nothing, "", "")
                            currentStatus.FilterTriggers.Remove(filterTrigger)
                            createLogEntry(LogEntryType.DebugLog, $"Updating status {currentStatus.Id}", "", Nothing, "", "")
                            persistence.UpdateTsEmailStatus(mailItem, currentStatus)
                        Else
                            createLogEntry(LogEntryType.DebugLog, "The filterTrigger.LogId is not equal to button.LogId. The trigger is not removed from the collection.", "", Nothing, "", "")
                        End If

                        ' The status is set to Resolved after UpdateTsEmailStatus has already
                        ' saved, so here the change reaches only the form regions refreshed below.
                        If currentStatus.IsResolved Then
                            currentStatus.Status = EmailStatusType.Resolved
                        End If

                        ' Every open form region is refreshed with the new status. If any explorer
                        ' region has an inline reply open, the method leaves at once, and regions
                        ' earlier in the list have already been updated.
                        If AdxOlFormsCollectionItem.FormInstanceCount > 0 Then
                            For i = 0 To AdxOlFormsCollectionItem.FormInstanceCount - 1
                                Dim formRegion As DefenderFormRegion = TryCast(AdxOlFormsCollectionItem.FormInstances(i), DefenderFormRegion)
                                If formRegion IsNot Nothing Then
                                    Dim formExplorer As Microsoft.Office.Interop.Outlook.Explorer = Nothing
                                    Try
                                        formExplorer = CType(formRegion.ExplorerObj, Microsoft.Office.Interop.Outlook.Explorer)
                                        If formExplorer IsNot Nothing AndAlso COMHelper.IsInlineResponseActive(formExplorer) Then
                                            ' Exit Sub skips the reset at the end of the method,
                                            ' so the flag is cleared here. The Finally block still
                                            ' runs and releases the COM objects.
                                            _buttonClickProcessing = False
                                            Exit Sub
                                        End If
                                        formRegion.UpdateForItem(mailItem.EntryID, currentStatus)
                                    Catch ex As Exception
                                        createLogEntry(LogEntryType.ErrorLog, "General error", "", ex, "", "")
                                    End Try
                                End If
                            Next
                        End If
                    End If
                End If

            End If
            createLogEntry(LogEntryType.DebugLog, "HandleButtonTriggerActions Finished", "", Nothing, "", "")

        Catch ex As Exception
            createLogEntry(LogEntryType.ErrorLog, "General error", "", ex, "", "")
        Finally
            ' mailItem is the same COM object as itemObj, so releasing itemObj covers it. The
            ' RDOMail wrapper and the selection are released separately.
            If itemObj IsNot Nothing Then
                Marshal.ReleaseComObject(itemObj)
                itemObj = Nothing
            End If
            If rDOMail IsNot Nothing Then
                Marshal.ReleaseComObject(rDOMail)
                rDOMail = Nothing
            End If

            If selection IsNot Nothing Then
                Marshal.ReleaseComObject(selection)
                selection = Nothing
            End If
        End Try
        ' This line is reached after every caught error as well, so a failed click does not lock
        ' out later clicks.
        _buttonClickProcessing = False
    End Sub
#End Region

End Class
