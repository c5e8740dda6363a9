' Starts the add-in's background worker threads, handles several Outlook window and ribbon events,
' and applies email statuses that a status poller delivers. Every daemon thread gets the
' cancellation token of the UI context, so cancelling that one source signals all of them at once.
' Statuses come in through EmailStatusPollerCallback. It queues not-found emails for re-upload and
' sends the rest to ProcessEmailStatus, which loads the MAPI message, adjusts its trigger actions
' and persists the status, switching to the UI thread when needed. The inline-response handlers
' keep a dictionary of MailItems keyed by window ID, and the close handlers release those COM
' objects.
Imports System.DirectoryServices.AccountManagement
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Threading

Imports AddinExpress.MSO
Imports AddinExpress.OL
Imports Newtonsoft.Json
Imports NLog
Imports Redemption
Imports Zenbetra.API
Imports Zenbetra.API.Model.Scribe.V1.Emails.Status
Imports Zenbetra.Common
Imports Zenbetra.Common.Daemons
Imports Zenbetra.Common.Logging
Imports Zenbetra.Common.Monitoring
Imports Zenbetra.Common.Windows
Imports ElveNix
Imports Zenbetra.LDAP
Imports Zenbetra.MAPI
Imports Zenbetra.Outlook.Daemons
Imports Zenbetra.Outlook.DB
Imports Zenbetra.Outlook.Filters
Imports Zenbetra.Outlook.Objects.Monitoring
Imports Zenbetra.Outlook.Sending
Imports Zenbetra.Outlook.Sending.Quarantine
Imports Zenbetra.Outlook.ThirdParty
Imports Zenbetra.Outlook.Utils
Imports Zenbetra.Outlook.WPF
Imports Zenbetra.Windows.Forms
Imports Zenbetra.API.Settings
Imports Zenbetra.Outlook.Objects

Partial Public Class AddinModule

    Inherits AddinExpress.MSO.ADXAddinModule


    ''' <summary>
    ''' Each thread is created only while its field is still Nothing, so calling this again starts
    ''' only the threads that are missing. Every group sits in its own Try, so if one thread fails
    ''' to start, the later ones are still tried.
    ''' </summary>
    Public Sub initialiseDaemons()

        ' The offline send and compliance daemons exist only when background checking is enabled.
        ' Each one can also be switched off on its own by a debugging flag, which is logged at
        ' debug level instead.
        If IsBackGroundCheckEnabled Then
            Try
                If Not Module1.DebuggingFlags.NO_BACKGROUND_CHECK Then
                    If _offlineSendRoutine Is Nothing Then

                        ' ParameterizedThreadStart lets Run receive the cancellation token as its
                        ' Object argument, which is passed in through Start below.
                        _offlineSendRoutine = New System.Threading.Thread(New ParameterizedThreadStart(AddressOf OfflineSendDaemon.Run))

                        _offlineSendRoutine.Name = "OfflineSendDaemon"

                        ' Lowest priority keeps this polling work from competing with the Outlook
                        ' UI thread.
                        _offlineSendRoutine.Priority = ThreadPriority.Lowest

                        ' As a background thread it does not keep the process alive when Outlook
                        ' shuts down; the runtime ends it without waiting.
                        _offlineSendRoutine.IsBackground = True
                        ' This token comes from the same CancellationTokenSource given to every
                        ' other daemon here, so cancelling it once stops them all.
                        _offlineSendRoutine.Start(WindowsAPIManager.UIContext.CancellationTokenSource.Token)
                    End If
                Else
                    createLogEntry(LogEntryType.Debug, "DebuggingFlags.NO_BACKGROUND_CHECK", DebuggingFlags.NO_BACKGROUND_CHECK)
                End If
            Catch ex As Exception
                createLogEntry(LogEntryType.Error, "An error when an offline send daemon thread is created.", "", ex)
            End Try

            Try
                ' Same pattern as the offline send daemon, but it can be switched off separately
                ' with its own debugging flag.
                If Not Module1.DebuggingFlags.NO_COMPLIANCE_ALERT Then
                    If _complianceSendRoutine Is Nothing Then
                        _complianceSendRoutine = New System.Threading.Thread(New ParameterizedThreadStart(AddressOf ComplianceAlertDaemon.Run))

                        _complianceSendRoutine.Name = "ComplianceSendDaemon"

                        _complianceSendRoutine.Priority = ThreadPriority.Lowest

                        _complianceSendRoutine.IsBackground = True
                        _complianceSendRoutine.Start(WindowsAPIManager.UIContext.CancellationTokenSource.Token)
                    End If
                Else
                    createLogEntry(LogEntryType.Debug, "DebuggingFlags.NO_COMPLIANCE_ALERT", DebuggingFlags.NO_COMPLIANCE_ALERT)
                End If
            Catch ex As Exception
                createLogEntry(LogEntryType.Error, "An error when an offline send daemon thread is created.", "", ex)
            End Try

        End If 'IsBackgroundCheckEnabled

        ' The report items daemon starts whether or not background checking is enabled, and no
        ' debugging flag can suppress it.
        Try
            If _reportItemsRoutine Is Nothing Then
                _reportItemsRoutine = New System.Threading.Thread(New ParameterizedThreadStart(AddressOf ReportItemsDaemon.Run))

                _reportItemsRoutine.Name = "ReportItemsDaemon"

                _reportItemsRoutine.Priority = ThreadPriority.Lowest

                _reportItemsRoutine.IsBackground = True
                _reportItemsRoutine.Start(WindowsAPIManager.UIContext.CancellationTokenSource.Token)
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "An error when a report items daemon thread is created.", "", ex)
        End Try

        ' All four sync and upload threads share one Try. If the sync thread's constructor throws,
        ' the upload workers after it are not started in this call. A later call creates only
        ' those whose field is still Nothing.
        Try
            ' The email sync and the three upload queues it and the send, receive and click
            ' handlers fill.
            If _emailSyncRoutine Is Nothing Then
                ' The object initializer sets the name, priority and background flag before Start,
                ' the same settings the other daemons get step by step.
                _emailSyncRoutine = New System.Threading.Thread(New ParameterizedThreadStart(AddressOf EmailSyncDaemon.Run)) With {.Name = "EmailSyncDaemon", .Priority = ThreadPriority.Lowest, .IsBackground = True}
                _emailSyncRoutine.Start(WindowsAPIManager.UIContext.CancellationTokenSource.Token)
            End If
            If _emailUploadRoutine Is Nothing Then
                _emailUploadRoutine = New System.Threading.Thread(New ParameterizedThreadStart(AddressOf EmailSyncDaemon.OnboardingEmailUploadWorker.Run)) With {.Name = "OnboardingEmailWorker", .Priority = ThreadPriority.Lowest, .IsBackground = True}
                _emailUploadRoutine.Start(WindowsAPIManager.UIContext.CancellationTokenSource.Token)
            End If
            If _sendReceiveEmailUploadRoutine Is Nothing Then
                _sendReceiveEmailUploadRoutine = New System.Threading.Thread(New ParameterizedThreadStart(AddressOf SendReceiveEmailUploadWorker.Run)) With {.Name = "SendReceiveEmailWorker", .Priority = ThreadPriority.Lowest, .IsBackground = True}
                _sendReceiveEmailUploadRoutine.Start(WindowsAPIManager.UIContext.CancellationTokenSource.Token)
            End If
            If _clickedEmailUploadRoutine Is Nothing Then
                _clickedEmailUploadRoutine = New System.Threading.Thread(New ParameterizedThreadStart(AddressOf ClickedEmailUploadWorker.Run)) With {.Name = "ClickedEmailWorker", .Priority = ThreadPriority.Lowest, .IsBackground = True}
                _clickedEmailUploadRoutine.Start(WindowsAPIManager.UIContext.CancellationTokenSource.Token)
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "An error when an email sync or upload thread is created.", "", ex)
        End Try

        ' A statistics interval of zero or less turns statistics gathering off completely, so no
        ' thread is created.
        If Settings.StatisticsLogInterval > 0 Then
            Try
                If Not Module1.DebuggingFlags.NO_STATS_MONITORING Then
                    If _gatheringStatistics Is Nothing Then
                        _gatheringStatistics = New System.Threading.Thread(New ParameterizedThreadStart(AddressOf StatisticsGathering.Run))

                        _gatheringStatistics.Name = "StatisticsDaemon"

                        _gatheringStatistics.Priority = ThreadPriority.Lowest

                        _gatheringStatistics.IsBackground = True
                        _gatheringStatistics.Start(WindowsAPIManager.UIContext.CancellationTokenSource.Token)
                    End If
                Else
                    createLogEntry(LogEntryType.Debug, "DebuggingFlags.NO_STATS_MONITORING", DebuggingFlags.NO_STATS_MONITORING)
                End If
            Catch ex As Exception
                createLogEntry(LogEntryType.Error, "An error when a statistics gathering daemon thread is created.", "", ex)
            End Try
        End If

        Try
            createLogEntry(LogEntryType.Debug, "Starting the custom garbage collection daemon.")
            ' The garbage collection daemon starts through its own Initialize rather than a thread
            ' made here, so it gets neither the shared token nor one of the thread fields.
            GarbageCollectorDaemon.Initialize()
            createLogEntry(LogEntryType.Info, "Custom garbage collection daemon started successfully.")
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "Could not start the custom garbage collection daemon.", "", ex)
        End Try

        Try
            ' Auto-complete synchronization needs two things: the debugging flag off and Guardian
            ' available. Its interval comes from settings.
            If Not Module1.DebuggingFlags.NO_AUTOCOMPLETE AndAlso Settings.HasGuardian Then
                Try
                    createLogEntry(LogEntryType.Debug, "Starting the auto-complete synchronization daemon.")
                    Threading.AutoCompleteSynchronizationDaemon.Initialize(Settings.AutoCompleteSynchronizationInterval)
                    createLogEntry(LogEntryType.Info, "Auto-complete synchronization daemon started successfully.")
                Catch ex As Exception
                    createLogEntry(LogEntryType.Error, "Could not start the auto-complete synchronization daemon.", "", ex)
                End Try
            Else
                ' Both values are logged, so the log shows which condition kept the daemon from
                ' starting.
                createLogEntry(LogEntryType.Info, $"Auto-complete synchronization daemon not started because {NameOf(Module1.DebuggingFlags.NO_AUTOCOMPLETE)} = {Module1.DebuggingFlags.NO_AUTOCOMPLETE} and/or {NameOf(Settings.HasGuardian)} = {Settings.HasGuardian}.")
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Logs every error that Add-in Express raises and marks it handled. If the logger itself
    ''' throws, the message still goes to Trace.
    ''' </summary>
    Private Sub AddinModule_OnError(e As AddinExpress.MSO.ADXErrorEventArgs) Handles Me.OnError
        Try
            My.LogManager.Local.Error(e.ADXError, "An error was thrown and handled in the add-in module.")
        Catch ex As Exception
            Trace.WriteLine(ex.Message)
        End Try

        e.Handled = True
    End Sub
    ''' <summary>
    ''' Every key that the inspector controller offers for redirection is marked handled.
    ''' </summary>
    Private Sub inspectorController_RedirectKey(keyArgs As KeyEventArgs, ByRef redirectControl As Control) Handles inspectorController.RedirectKey
        keyArgs.Handled = True
    End Sub

    ''' <summary>
    ''' When an inline reply opens in an explorer, this may run the defender check on it. It also
    ''' remembers the reply's MailItem under the window ID so the close handlers can release it
    ''' later.
    ''' </summary>
    Private Sub adxOutlookEvents_ExplorerInlineResponseEx(sender As Object, itemObject As Object, sourceObject As Object) Handles adxOutlookEvents.ExplorerInlineResponseEx
        Dim explorer As Microsoft.Office.Interop.Outlook.Explorer = Nothing
        Dim inlineMailItem As Microsoft.Office.Interop.Outlook.MailItem = Nothing
        Try
            createLogEntry(LogEntryType.Trace, NameOf(adxOutlookEvents_ExplorerInlineResponseEx))
            ' TryCast gives Nothing for any source that is not an Explorer, and the handler then
            ' does nothing.
            explorer = TryCast(sourceObject, Microsoft.Office.Interop.Outlook.Explorer)

            If Not explorer Is Nothing Then

                ' CObj makes ActiveInlineResponse a late-bound call that is resolved at run time.
                ' TryCast then drops any response that is not a MailItem.
                inlineMailItem = TryCast(CObj(explorer).ActiveInlineResponse, Microsoft.Office.Interop.Outlook.MailItem)

                If Not inlineMailItem Is Nothing Then
                    ' An item with a blank EntryID is skipped for the defender check but is still
                    ' stored below.
                    If Not String.IsNullOrWhiteSpace(inlineMailItem.EntryID) Then
                        If Settings.HasInboundCheck Then
                            ' The defender check runs only when inbound checking is on, the item's
                            ' folder is not forbidden and the debugging flag does not turn the
                            ' check off.
                            If Not COMHelper.IsForbiddenFolder(inlineMailItem) Then
                                If Not DebuggingFlags.NO_DEFENDER_CHECK Then
                                    processDefender(inlineMailItem, sourceObject, False)
                                End If 'NO_DEFENDER_CHECK
                            End If 'IsForbiddenFolder
                        End If

                    End If
                    Dim iWindowID As Integer = COMHelper.GetWindowID(sourceObject)
                    ' Dictionary.Add throws if this window ID already has an entry. The catch
                    ' below then logs it, and the new item is not stored.
                    inlineResponsesDictionary.Add(iWindowID, inlineMailItem)
                End If
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "General error", , ex)
        End Try
    End Sub

    ''' <summary>
    ''' Releases the inline reply stored for this window and reconnects item events to whatever the
    ''' explorer now shows. It then drops any item event connection that is still open.
    ''' </summary>
    Private Sub adxOutlookEvents_ExplorerInlineResponseCloseEx(sender As Object, sourceObject As Object) Handles adxOutlookEvents.ExplorerInlineResponseCloseEx
        Try


            Dim _inlineMaiLItem As Microsoft.Office.Interop.Outlook.MailItem
            ' The window ID must match the key used in ExplorerInlineResponseEx, or the stored
            ' item is never found and never released.
            Dim iWindowID As Integer = COMHelper.GetWindowID(sourceObject)
            If inlineResponsesDictionary.ContainsKey(iWindowID) Then
                _inlineMaiLItem = inlineResponsesDictionary(iWindowID)
                If Not _inlineMaiLItem Is Nothing Then
                    ' ReleaseComObject decrements the runtime callable wrapper's reference count.
                    ' The item must not be used after this, so the dictionary entry is removed
                    ' with it.
                    Marshal.ReleaseComObject(_inlineMaiLItem)
                    _inlineMaiLItem = Nothing
                    inlineResponsesDictionary.Remove(iWindowID)

                    'outlook opens in an explorer view with the selected item in the reading pane when the inline response is closed'
                    'Therefore we need to connect the outlookItemsEvent to the selected item'
                    If Not COMHelper.IsInlineResponseActive(sourceObject) AndAlso COMHelper.IsInExplorerView(sourceObject) Then
                        ConnectToSelectedItem(sourceObject, sourceObject)
                    End If
                End If
            End If

            'we may have already connected the events to the inline response'
            'these wil be from readItemSafe and it's ok to remove the connection, in the explorer events it will be reconnected if its a changed item'

            If Not outlookItemEvents Is Nothing AndAlso outlookItemEvents.IsConnected Then
                outlookItemEvents.RemoveConnection()
            End If

        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "General error", , ex)
        End Try
    End Sub

    ''' <summary>
    ''' When a whole explorer closes, any inline reply still stored for its window is released the
    ''' same way, without reconnecting to a selection.
    ''' </summary>
    Private Sub adxOutlookEvents_ExplorerClose(sender As Object, explorer As Object) Handles adxOutlookEvents.ExplorerClose
        Try
            Dim _inlineMaiLItem As Microsoft.Office.Interop.Outlook.MailItem
            Dim iWindowID As Integer = COMHelper.GetWindowID(explorer)
            If inlineResponsesDictionary.ContainsKey(iWindowID) Then
                _inlineMaiLItem = inlineResponsesDictionary(iWindowID)
                If Not _inlineMaiLItem Is Nothing Then
                    Marshal.ReleaseComObject(_inlineMaiLItem)
                    _inlineMaiLItem = Nothing
                    inlineResponsesDictionary.Remove(iWindowID)
                End If
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "General error", , ex)
        End Try

    End Sub

    ''' <summary>
    ''' Before Outlook builds the ribbon, the sending checkbox is set to match the current
    ''' enableSendingSandbox value.
    ''' </summary>
    Private Sub AddinModule_OnRibbonBeforeCreate(sender As Object, ribbonId As String) Handles Me.OnRibbonBeforeCreate
        EnableSendingCbx.Pressed = enableSendingSandbox
    End Sub

    ''' <summary>
    ''' Looks at every action of every trigger and returns True at the first WarningPane, BlockAll
    ''' or BlockAllExternal action. For example, if the first trigger has no actions and the second
    ''' has BlockAllExternal, the result is True. With no triggers at all, the result is False.
    ''' </summary>
    Public Shared Function CheckForActionableStatus(status As Zenbetra.API.Model.Scribe.V1.Emails.Status.EmailStatus) As Boolean

        For Each trigger In status.FilterTriggers
            For Each triggerAction In trigger.TriggerActions
                Select Case triggerAction.Action
                    Case TriggerActionType.WarningPane,
                    TriggerActionType.BlockAll,
                    TriggerActionType.BlockAllExternal
                        Return True
                    Case Else
                    'this action is not actionable'
                End Select
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Applies a polled status to the MAPI message with the given entry ID. It first settles the
    ''' trigger actions, then persists the status either straight away on this thread or through the
    ''' UI thread.
    ''' </summary>
    Public Shared Sub ProcessEmailStatus(ByVal entryID As String, ByVal status As Zenbetra.API.Model.Scribe.V1.Emails.Status.EmailStatus)

        createLogEntry(LogEntryType.Debug, "thread", Thread.CurrentThread.ManagedThreadId)

        Dim sess As RDOSession = MAPIManager.RdoSession
        Dim primaryAddress As String = String.Empty
        Dim allAddresses As List(Of String) = New List(Of String)
        Dim item As RDOMail = Nothing

        Try
            createLogEntry(LogEntryType.Info, $"A status for the item ID {entryID} is retrieved.", $"Id: {status.Id}, Status: {status.Status}, Number of triggers: {status.FilterTriggers.Count}, FirstPolled: {status.FirstPolled}")
            Try
                ' The message is looked up first in the remembered primary store.
                item = sess.GetMessageFromID(entryID, PrimaryStoreID)
            Catch ex As Exception
                createLogEntry(LogEntryType.Debug, "Can't retrieve item, updating storeID")
                ' After a failed lookup, the shared PrimaryStoreID is cleared for good and the
                ' lookup is tried once more with it. If that also throws, the outer Catch logs the
                ' error and nothing is persisted.
                PrimaryStoreID = String.Empty
                item = sess.GetMessageFromID(entryID, PrimaryStoreID)
            End Try
            ' The factory picks a persistence helper for this particular item, and that helper is
            ' used both to read and to write the status.
            Dim persistance As IPersistence = PersistenceFactory.Instance.GetPersistenceHelper(item)
            Dim dbStatus As Zenbetra.API.Model.Scribe.V1.Emails.Status.EmailStatus = CType(persistance.GetTsEmailStatus(item), Zenbetra.API.Model.Scribe.V1.Emails.Status.EmailStatus)

            ' A stored status counts as existing only if it is not Nothing and has a non-empty Id.
            ' Existing emails get their actions cleaned; new emails have each trigger's actions
            ' run through HandleTriggerActions.
            If Not dbStatus Is Nothing AndAlso Not String.IsNullOrEmpty(dbStatus.Id) Then
                'this is an existing email'
                'clean any non auto release or warning pane status'

                status = cleanTriggerActions(status)
            Else
                'new email'
                For Each trigger In status.FilterTriggers
                    trigger.TriggerActions = HandleTriggerActions(trigger.TriggerActions, item, False)
                Next
            End If

            ' A resolved status is always saved as CheckComplete, whatever status the server
            ' reported.
            If status.IsResolved Then
                status.Status = EmailStatusType.CheckComplete
            End If

            Dim statusMessage As String = $"Status={status.Status.ToString()}; HasWarningPane={status.HasWarningPane}, UniqueEmailId={status.Id}, EntryId={entryID}"
            createLogEntry(LogEntryType.Info, "Updating email status", statusMessage)
            ' Statuses with a warning pane, and the item matching storedEntryID, are persisted on
            ' the UI thread. All others are persisted directly on this thread at the Else branch.
            If status.HasWarningPane OrElse entryID = storedEntryID Then
                ' The lock makes callers take turns using the UI context.
                ' SynchronizationContext.Send blocks until the delegate finishes, so the item
                ' released in Finally is still valid while the delegate runs.
                SyncLock WindowsAPIManager.UIContext.SyncObject
                    Try
                        WindowsAPIManager.UIContext.Context.Send(
                        Sub()
                            For Each trigger In status.FilterTriggers
                                ' The trigger actions are run again here, directly on the UI thread,
                                ' before the status is persisted.
                                trigger.TriggerActions = Module1.HandleTriggerActions(trigger.TriggerActions, item, False)
                            Next
                            If status.IsResolved Then
                                status.Status = EmailStatusType.CheckComplete
                            End If
                            persistance.AddTsEmailStatus(item, status)
                        End Sub,
                        Nothing
                    )
                    Catch e As System.ComponentModel.InvalidAsynchronousStateException
                        ' If the UI context cannot take the call, this path only logs the
                        ' exception, and the status is not persisted.
                        My.LogManager.Local.Error(e, Reflection.MethodBase.GetCurrentMethod().Name)
                    End Try
                End SyncLock

                ' The FirstPolled property uses the DateTimeOffset.MinValue as the default value for itself.
                ' TimeSpans larger than about 10675199 days (292,078.18 years) may cause OverflowException exceptions
                If (Not status.FirstPolled = Nothing) AndAlso (Not status.FirstPolled = DateTimeOffset.MinValue) Then
                    ' isFaulted is True when the internet connection was re-established at or
                    ' after the first poll. A slow status is then expected and is not logged as an
                    ' error.
                    Dim isFaulted As Boolean = InternetConnectionWatcher.InternetConnectionEstablished.ToUniversalTime() >= status.FirstPolled
                    Dim now As DateTimeOffset = DateTimeOffset.UtcNow
                    Dim polledAt As DateTimeOffset = status.FirstPolled
                    Dim diff As TimeSpan = now.Subtract(polledAt)
                    ' The elapsed time is rounded to two decimal places, so for example 45.678
                    ' seconds is logged as 45.68.
                    Dim diffInSeconds As Double = Math.Round(diff.TotalSeconds, 2, MidpointRounding.AwayFromZero)
                    ' If the threshold setting is Nothing, 30 seconds is used. For example, 45.68
                    ' seconds with no reconnect since the first poll is logged at Error; the same
                    ' delay after a reconnect is logged at Debug.
                    Dim firstPolledErrorReportThresholdInSec As Integer = If(Settings.FirstPollErrorReportThresholdInSec, 30)

                    ' The difference is negative when FirstPolled lies after the local UTC time
                    ' now. It is only logged and never measured against the threshold.
                    If (diffInSeconds < 0) Then
                        createLogEntry(LogEntryType.Warn, $"Negative time difference since first poll: {diffInSeconds}s", status.Id)
                        createLogEntry(LogEntryType.Info, $"Negative time difference since first poll: {diffInSeconds}s", status.Id)
                    Else
                        createLogEntry(If(Not isFaulted AndAlso diffInSeconds >= firstPolledErrorReportThresholdInSec, LogEntryType.Error, LogEntryType.Debug), $"Time elapsed since first poll event and assigning a status to email: {diffInSeconds}s", $"Id: {status.Id}, Status: {status.Status}, Number of triggers: {status.FilterTriggers.Count}, FirstPolled: {status.FirstPolled}")
                        createLogEntry(LogEntryType.Info, $"Time elapsed since first poll event and assigning a status to email: {diffInSeconds}s", $"Id: {status.Id}, Status: {status.Status}, Number of triggers: {status.FilterTriggers.Count}, FirstPolled: {status.FirstPolled}")
                    End If
                End If
            Else
                ' Here the trigger actions were already handled above, so the status is stored
                ' directly without going to the UI thread.
                persistance.AddTsEmailStatus(item, status)
            End If
        Catch ex As Exception
            My.LogManager.Local.Error(ex, Reflection.MethodBase.GetCurrentMethod().Name)
        Finally

            ' The COM message is released on every path, including failed lookups and failed
            ' persistence.
            If Not item Is Nothing Then
                Marshal.ReleaseComObject(item)
                item = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns whether entryId matches storedEntryID. The first check is done on the calling
    ''' thread.
    ''' </summary>
    Public Shared Function KeepAlivePollerCallback(entryId As String) As Boolean
        Dim itemSelected As Boolean = False
        itemSelected = (entryId = storedEntryID)

        ' On a mismatch, the comparison is done again inside a delegate run through the UI
        ' context, so the result uses the value as read on the UI thread. If that call fails, the
        ' first result, False, is returned.
        If Not itemSelected Then
            SyncLock WindowsAPIManager.UIContext.SyncObject
                Try
                    WindowsAPIManager.UIContext.Context.Send(
                    Sub()
                        itemSelected = (entryId = storedEntryID)
                    End Sub,
                    Nothing
                )
                Catch e As System.ComponentModel.InvalidAsynchronousStateException
                    My.LogManager.Local.Error(e, Reflection.MethodBase.GetCurrentMethod().Name)
                End Try
            End SyncLock
        End If

        Return itemSelected
    End Function

    ''' <summary>
    ''' Each dictionary key is an entry ID and each value its polled status. Every entry has its own
    ''' Try, so one failing email does not stop the rest of the batch.
    ''' </summary>
    Public Shared Sub EmailStatusPollerCallback(data As Dictionary(Of String, EmailStatus))

        createLogEntry(LogEntryType.Debug, "thread", Thread.CurrentThread.ManagedThreadId)

        Dim emailsToReupload As List(Of String) = New List(Of String)
        Dim currentEmailId As String = String.Empty
        Dim item As RDOMail = Nothing

        Try
            For Each kvp As KeyValuePair(Of String, EmailStatus) In data

                Try

                    Dim status As EmailStatus = kvp.Value
                    currentEmailId = status.Id

                    Select Case status.Status

                        ' Every NotFound email is queued for re-upload. The CanSync branch only
                        ' decides whether an error is logged first.
                        Case EmailStatusType.NotFound

                            Dim message = "Email not found"

                            createLogEntry(LogEntryType.Debug, message, currentEmailId)

                            'This Email can't be found by the email_id.  It is possible that the server has not had time to receive it yet.
                            'If this is an OOB-enabled outlook, we should assume that the email was synced by the OOB.
                            If CanSync Then
                                ' If this user is SYNCABLE then they should have been synced (since they didn't have the GUARDIAN_SYNCED property set)
                                ' Therefore, the OOB has inexplicably dropped this email.
                            Else
                                createLogEntry(LogEntryType.Error, $"Email not synced by external source (gateway, etc...) but should have been. email_id", currentEmailId)
                                createLogEntry(LogEntryType.Debug, $"Ignoring IsAllowedToSync and uploading email anyways. email_id", currentEmailId)
                            End If

                            emailsToReupload.Add(kvp.Key)

                        Case Else

                            ' With the database on, every status that is not NotFound goes to
                            ' ProcessEmailStatus. With it off, only actionable, selected or
                            ' warning-pane statuses do. For example, with the database off, a
                            ' status with no blocking actions, not selected and no warning pane is
                            ' skipped. The order of the checks only changes which message is
                            ' logged.
                            If Not Settings.DBSetting = SQLiteSetting.Off Then
                                createLogEntry(LogEntryType.Debug, $"DB enabled - calling ProcessEmailStatus. Status: {status.Status.ToString()}, HasWarningPane: {status.HasWarningPane}, TsEmailId: {currentEmailId}")
                                ProcessEmailStatus(kvp.Key, status)

                            ElseIf CheckForActionableStatus(status) Then
                                ' DB is disabled but we still need to perform some triggers

                                createLogEntry(LogEntryType.Debug, $"Actionable status - calling ProcessEmailStatus. Status: {status.Status.ToString()}, HasWarningPane: {status.HasWarningPane}, TsEmailId: {currentEmailId}")
                                ProcessEmailStatus(kvp.Key, status)

                            ElseIf kvp.Key = storedEntryID Then
                                ' DB is disabled but item is selected so we need to perform on-selection triggers
                                createLogEntry(LogEntryType.Debug, $"Current selected item - calling ProcessEmailStatus. Status: {status.Status.ToString()}, HasWarningPane: {status.HasWarningPane}, TsEmailId: {currentEmailId}")
                                ProcessEmailStatus(kvp.Key, status)
                            ElseIf status.HasWarningPane Then
                                ' DB is disabled but item has warning pane
                                createLogEntry(LogEntryType.Debug, $"Has warning pane - calling ProcessEmailStatus. Status: {status.Status.ToString()}, HasWarningPane: {status.HasWarningPane}, TsEmailId: {currentEmailId}")
                                ProcessEmailStatus(kvp.Key, status)
                            Else
                                ' DB is disabled AND nothing on the item requires processing so do nothing
                                createLogEntry(LogEntryType.Debug, $"No trigger actions to evaluate on this status and not selected email, Status: {status.Status.ToString()}, HasWarningPane: {status.HasWarningPane}, TsEmailId: {currentEmailId}")
                            End If

                    End Select

                Catch ex As Exception
                    ' An exception with this HResult is logged at Info as an entry ID with no
                    ' item, not as an error.
                    If ex.HResult = -2147221233 Then
                        createLogEntry(LogEntryType.Info, "EntryID not assigned to an item", kvp.Key)
                    Else
                        createLogEntry(LogEntryType.Error, "Error trying to tag email", currentEmailId, ex)
                    End If

                Finally
                    If Not item Is Nothing Then
                        Marshal.ReleaseComObject(item)
                        item = Nothing
                    End If
                End Try

                ' The throttle runs after every entry, whether it succeeded or failed, before the
                ' next one starts.
                Zenbetra.MAPI.Helpers.ThrottleOnlineMode(25, CStr(connection_type))
            Next

            If emailsToReupload.Any() Then
                createLogEntry(LogEntryType.Debug, "Re-uploading emails count", emailsToReupload.Count)
                ' All the NotFound emails are re-uploaded together in one call after the loop, not
                ' one at a time.
                reuploadEmails(emailsToReupload, True, True)
            End If

        Catch ex As Exception
            ' Only failures outside the per-entry handling end up here, such as during enumeration
            ' or the re-upload, and they are logged at Debug level.
            createLogEntry(LogEntryType.Debug, "General error", "", ex)
        End Try

    End Sub

End Class
