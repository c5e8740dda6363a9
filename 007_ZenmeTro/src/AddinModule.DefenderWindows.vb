' Finds the open Outlook windows that are showing a given mail item and applies a defender status
' to them, and also answers whether such an item is shown in any open window. Items are matched on
' entry ID through the session's CompareEntryIDs. For explorers, only the first selected item is
' compared; for inspectors, the current item is compared. Each COM object taken from Outlook is
' released in a Finally block, with per-window objects released at the end of each pass and the
' collection and session released at the end of the method. A failure in one window is logged and
' the scan carries on with the next, so none of these methods throws to its caller.
Imports System.IO
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.Windows.Forms
Imports System.Windows.Forms.SystemInformation
Imports PdfSharp.Pdf

Imports AddinExpress.MSO
Imports AddinExpress.OL

Imports ZenmeTro.Threading
Imports Newtonsoft.Json
Imports Redemption
Imports Zenbetra.API.Model.Scribe.V1
Imports Zenbetra.Common
Imports Zenbetra.Common.Logging
Imports Zenbetra.Outlook
Imports Zenbetra.Outlook.Filters
Imports Zenbetra.Outlook.WPF.SupportForm
Imports Utilities

Imports Outlook = Microsoft.Office.Interop.Outlook

Partial Public Class AddinModule
    Inherits ADXAddinModule

#Region "Status Management"

    ''' <summary>
    ''' Walks every open explorer. Wherever the first selected item matches entryId, it hands that
    ''' window and the status to ApplyDefenderStatusToOutlookWindow. The loop does not stop at the
    ''' first match, so every matching explorer is handled. An explorer with several items selected
    ''' matches only when the target item is the first one.
    ''' </summary>
    Public Sub ApplyDefenderToItemExplorers(ByVal entryId As String, ByVal status As Emails.Status.EmailStatus)
        Dim [nameSpace] As Outlook.NameSpace = Nothing
        Dim activeExplorerWindows As Outlook.Explorers = Nothing
        Dim currentExplorer As Outlook.Explorer = Nothing
        Dim itemSelection As Outlook.Selection = Nothing
        Dim singleItem As Object = Nothing
        Try
            ' The session supplies CompareEntryIDs. That call lets Outlook decide whether two IDs
            ' refer to the same item, instead of relying on a plain string comparison.
            [nameSpace] = Me.OutlookApp.Session
            activeExplorerWindows = Me.OutlookApp.Explorers
            ' The bound is evaluated once, when the loop starts. Outlook collections are 1-based,
            ' so indices run from 1 to Count, and with no windows open the loop body never runs.
            For Item As Integer = 1 To activeExplorerWindows.Count
                Try
                    currentExplorer = activeExplorerWindows.Item(Item)
                    ' Explorers for which COMHelper.IsInExplorerView returns False are skipped
                    ' without their Selection ever being read.
                    If COMHelper.IsInExplorerView(currentExplorer) Then
                        itemSelection = currentExplorer.Selection
                        If itemSelection.Count > 0 Then
                            ' singleItem is typed Object, so EntryID is resolved at run time. An
                            ' item that lacks that member raises an error, which the Catch of this
                            ' pass logs.
                            singleItem = itemSelection.Item(1)
                            If String.IsNullOrWhiteSpace(singleItem.EntryID) Then
                                createLogEntry(LogEntryType.Warning, "An item doesn't have EntryID set.", "", Nothing, "", "")
                                ' An item without an EntryID is skipped and the scan moves on to
                                ' the next explorer window. The Finally block of this pass still
                                ' releases everything acquired so far.
                                Continue For
                            End If
                            If [nameSpace].CompareEntryIDs(singleItem.EntryID, entryId) Then
                                ' When COMHelper.IsInlineResponseActive reports True for this
                                ' window, no status is applied, even though the matching item is
                                ' selected. The Finally block still releases the item, the
                                ' selection and the window.
                                If COMHelper.IsInlineResponseActive(currentExplorer) Then
                                    Continue For
                                End If
                                ApplyDefenderStatusToOutlookWindow(currentExplorer, status)
                            End If
                        End If
                    End If

                Catch e As Exception
                    ' The log severity depends on the status. When the status has a warning pane,
                    ' a failure means a banner was not shown, so it is logged as CheckProblem with
                    ' the status Id. Otherwise it is logged as Info with no Id.
                    If status.HasWarningPane Then
                        createLogEntry(LogEntryType.CheckProblem, "An error while iterating over all explorer windows opened has prevented a defender banner from rendering.", status.Id,
                                       e, "", "")
                    Else
                        createLogEntry(LogEntryType.Info, "An error while iterating over all explorer windows opened.",
                                       "", e, "", "")
                    End If
                Finally
                    ' References are released in reverse order of acquisition and then reset to
                    ' Nothing. This way a pass that fails early cannot release a reference left
                    ' over from the previous pass.
                    If Not singleItem Is Nothing Then
                        ReleaseComObject(singleItem) : singleItem = Nothing
                    End If
                    If Not itemSelection Is Nothing Then
                        ReleaseComObject(itemSelection) : itemSelection = Nothing
                    End If
                    If Not currentExplorer Is Nothing Then
                        ReleaseComObject(currentExplorer) : currentExplorer = Nothing
                    End If
                End Try
            Next Item
        Catch ex As Exception
            ' Reached only when the session, the Explorers collection or its Count cannot be
            ' obtained. Failures inside a single window are caught within the loop.
            createLogEntry(LogEntryType.CheckProblem,
                           "Can't apply an instance of the form region class to explorer windows.",
                           "", ex, "", "")
        Finally
            ' Each pass releases its item, selection and window in its own Finally; here the
            ' collection and the session are released.
            If Not activeExplorerWindows Is Nothing Then
                ReleaseComObject(activeExplorerWindows) : activeExplorerWindows = Nothing
            End If
            If Not [nameSpace] Is Nothing Then
                ReleaseComObject([nameSpace]) : [nameSpace] = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Works like ApplyDefenderToItemExplorers but compares each open inspector's CurrentItem with
    ''' entryId, with no view check or inline-response check. Every inspector is tested, so several
    ''' inspectors showing the same item all receive the status.
    ''' </summary>
    Public Sub ApplyDefenderToItemInspectors(ByVal entryId As String, ByVal status As Emails.Status.EmailStatus)
        Dim [nameSpace] As Outlook.NameSpace = Nothing
        Dim activeInspectorWindows As Outlook.Inspectors = Nothing
        Dim currentInspector As Outlook.Inspector = Nothing
        Dim singleItem As Object = Nothing
        Try
            [nameSpace] = Me.OutlookApp.Session
            activeInspectorWindows = Me.OutlookApp.Inspectors
            For Item As Integer = 1 To activeInspectorWindows.Count
                Try
                    currentInspector = activeInspectorWindows.Item(Item)
                    ' CurrentItem is late-bound as well. An inspector whose item has no EntryID
                    ' member raises an error, which this pass's Catch handles with the same
                    ' severity split as the explorer loop.
                    singleItem = currentInspector.CurrentItem
                    If String.IsNullOrWhiteSpace(singleItem.EntryID) Then
                        createLogEntry(LogEntryType.Warning, "An item doesn't have EntryID set.", "", Nothing, "", "")
                        ' An item without an EntryID is skipped and the scan moves on to the next
                        ' inspector. The Finally block of this pass still releases what is held.
                        Continue For
                    End If
                    If [nameSpace].CompareEntryIDs(singleItem.EntryID, entryId) Then
                        ApplyDefenderStatusToOutlookWindow(currentInspector, status)
                    End If
                Catch e As Exception
                    If status.HasWarningPane Then
                        createLogEntry(LogEntryType.CheckProblem,
                                       "An error while iterating over all inspector windows opened has prevented a defender banner from rendering.",
                                       status.Id,
                                       e, "", "")
                    Else
                        createLogEntry(LogEntryType.Info, "An error while iterating over all inspector windows opened.",
                                       "", e, "", "")
                    End If
                Finally
                    If Not singleItem Is Nothing Then
                        ReleaseComObject(singleItem) : singleItem = Nothing
                    End If
                    If Not currentInspector Is Nothing Then
                        ReleaseComObject(currentInspector) : currentInspector = Nothing
                    End If
                End Try
            Next Item
        Catch ex As Exception
            createLogEntry(LogEntryType.CheckProblem,
                           "Can't apply an instance of the form region class to inspector windows.",
                           "", ex, "", "")
        Finally
            If Not activeInspectorWindows Is Nothing Then
                ReleaseComObject(activeInspectorWindows) : activeInspectorWindows = Nothing
            End If
            If Not [nameSpace] Is Nothing Then
                ReleaseComObject([nameSpace]) : [nameSpace] = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when entryId matches the first selected item of any explorer or the current
    ''' item of any inspector. Inspectors are scanned only when no explorer matches. Errors inside
    ''' either scan are logged there and count as no match, so this returns False rather than
    ''' throwing.
    ''' </summary>
    Public Shared Function IsEmailInActiveOutlookWindow(ByVal m As AddinModule, ByVal entryId As String) As Boolean
        Dim isEmailInActiveWindow As Boolean = False
        isEmailInActiveWindow = IsEmailInActiveExplorers(m, entryId)
        'If check fails for explorers, walk inspectors to test
        If Not isEmailInActiveWindow Then
            Dim defaultSw = New Stopwatch
            isEmailInActiveWindow = IsEmailInActiveInspectors(m, entryId)
        End If
        Return isEmailInActiveWindow
    End Function

    ''' <summary>
    ''' Shared, and takes the module m to reach OutlookApp. It stops at the first explorer whose
    ''' first selected item matches. Before True is returned, the Finally of that pass and the outer
    ''' Finally both still run, so all references are released. An empty EntryID is not checked
    ''' first here; it goes straight to CompareEntryIDs, and any error that raises is logged before
    ''' the next window is tried.
    ''' </summary>
    Public Shared Function IsEmailInActiveExplorers(ByVal m As AddinModule, ByVal entryId As String) As Boolean
        Dim [nameSpace] As Outlook.NameSpace = Nothing
        Dim explorers As Outlook.Explorers = Nothing
        Dim ce As Outlook.Explorer = Nothing
        Dim ss As Outlook.Selection = Nothing
        Dim currentItem As Object = Nothing
        Try
            [nameSpace] = m.OutlookApp.Session
            explorers = m.OutlookApp.Explorers
            ' The window count is captured once. Windows opened or closed during the scan are not
            ' reflected in it, and indexing a window that has since closed raises an error, which
            ' is logged by the Catch of that pass.
            Dim winCount As Integer = explorers.Count
            For i = 1 To winCount
                Try
                    ce = explorers.Item(i)
                    If COMHelper.IsInExplorerView(ce) Then
                        ss = ce.Selection
                        If ss.Count > 0 Then
                            currentItem = ss.Item(1)
                            ' Example: with three explorers where only the second has the item
                            ' selected first, pass 1 releases its objects and continues. Pass 2
                            ' returns True, and the third explorer is never fetched.
                            If [nameSpace].CompareEntryIDs(currentItem.EntryID, entryId) Then
                                ' The Finally block of this pass releases currentItem, ss and ce.
                                Return True
                            End If
                        End If
                    End If
                Catch ex As System.Exception
                    createLogEntry(LogEntryType.CheckProblem, "An error while iterating over all explorer windows opened.", "", ex, "", "")
                Finally
                    If Not currentItem Is Nothing Then
                        ReleaseComObject(currentItem) : currentItem = Nothing
                    End If
                    If Not ss Is Nothing Then
                        ReleaseComObject(ss) : ss = Nothing
                    End If
                    If Not ce Is Nothing Then
                        ReleaseComObject(ce) : ce = Nothing
                    End If
                End Try
            Next
        Catch ex As System.Exception
            createLogEntry(LogEntryType.CheckProblem, "Can't get Outlook Explorers collection.", "", ex, "", "")
        Finally
            If Not (explorers Is Nothing) Then
                ReleaseComObject(explorers) : explorers = Nothing
            End If
            If Not ([nameSpace] Is Nothing) Then
                ReleaseComObject([nameSpace]) : [nameSpace] = Nothing
            End If
        End Try
        ' Reached when no explorer matched, when no explorers are open, or when the session or
        ' collection could not be obtained.
        Return False
    End Function

    ''' <summary>
    ''' Same shape as IsEmailInActiveExplorers, but it compares each inspector's CurrentItem and
    ''' applies no view filter. It returns True at the first match, and the Finally blocks release
    ''' the objects held.
    ''' </summary>
    Public Shared Function IsEmailInActiveInspectors(ByVal m As AddinModule, ByVal entryId As String) As Boolean
        Dim [nameSpace] As Outlook.NameSpace = Nothing
        Dim inspectors As Outlook.Inspectors = Nothing
        Dim currentInspector As Outlook.Inspector = Nothing
        Dim currentItem As Object = Nothing
        Try
            [nameSpace] = m.OutlookApp.Session
            inspectors = m.OutlookApp.Inspectors
            Dim winCount As Integer = inspectors.Count
            For i = 1 To winCount
                Try
                    currentInspector = inspectors.Item(i)
                    currentItem = currentInspector.CurrentItem
                    If [nameSpace].CompareEntryIDs(currentItem.EntryID, entryId) Then
                        ' The Finally block of this pass releases currentItem and currentInspector.
                        Return True
                    End If
                Catch ex As System.Exception
                    createLogEntry(LogEntryType.CheckProblem, "An error while iterating over all inspector windows opened.", "", ex, "", "")
                Finally
                    If Not currentItem Is Nothing Then
                        ReleaseComObject(currentItem) : currentItem = Nothing
                    End If
                    If Not currentInspector Is Nothing Then
                        ReleaseComObject(currentInspector) : currentInspector = Nothing
                    End If
                End Try
            Next
        Catch ex As System.Exception
            createLogEntry(LogEntryType.CheckProblem, "Can't get Outlook Inspectors collection.", "", ex, "", "")
        Finally
            If Not (inspectors Is Nothing) Then
                ReleaseComObject(inspectors) : inspectors = Nothing
            End If
            If Not ([nameSpace] Is Nothing) Then
                ReleaseComObject([nameSpace]) : [nameSpace] = Nothing
            End If
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Setting Handled marks the error as dealt with for the Add-in Express forms manager, and the
    ''' exception is only written to the log. The Catch covers a failure while touching args or
    ''' logging, and records that under a separate message.
    ''' </summary>
    Private Sub AdxOlFormsManager_OnError(sender As Object, args As AddinExpress.OL.ErrorEventArgs) Handles AdxOlFormsManager.OnError
        ' We handle all exceptions in the region's code
        Try
            args.Handled = True
            ' let's just log the event
            createLogEntry(LogEntryType.CheckProblem, "An exception was thrown while dealing with form regions.",
                           "", args.Exception, "", "")
        Catch ex As Exception
            createLogEntry(LogEntryType.CheckProblem, "An exception was thrown in the forms manager.", "", ex, "", "")
        End Try
    End Sub

#End Region ' Status Management

#Region "Explorer Folder Switch"

    ''' <summary>
    ''' Logs each explorer folder switch as a Warning entry with no item, status or exception
    ''' attached; the explorer argument is not used. If writing that entry fails, the failure is
    ''' logged again as CheckProblem.
    ''' </summary>
    Private Sub adxOutlookEvents_ExplorerFolderSwitch(sender As Object, explorer As Object) Handles _
        adxOutlookEvents.ExplorerFolderSwitch
        Try
            createLogEntry(LogEntryType.Warning, "ExplorerFolderSwitch", "", Nothing, "", "")
        Catch ex As Exception
            createLogEntry(LogEntryType.CheckProblem,
                           "An exception was thrown in the explorer folder switch event handler.",
                           "", ex, "", "")
        End Try
    End Sub

#End Region ' Explorer Folder Switch

End Class
