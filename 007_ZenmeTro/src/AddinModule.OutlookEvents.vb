' Handles the add-in's Outlook application events (startup, quit, item send, new mail, inspector
' close) and three ribbon buttons, all sharing the module's state flags, timers and background
' workers. On send, the item is filtered by type, blocked in sandbox mode, skipped if it is a
' meeting response or cancellation, and otherwise handed to the Helper routine chosen by
' Settings.CheckMethod along with e.Cancel. New mail either queues entry IDs for the upload worker
' or starts a quick sync, and only when CanSync and startUpDone are both set. HandleShutdown
' clears startUpDone first so the gated handlers stop working, then stops timers, waits briefly
' for the sync worker, releases COM references and flushes the log last. The reset events exposed
' at the end let other code wait on or signal the module's routines.
Imports System.Threading
Imports Redemption
Imports AddinExpress.MSO
Imports AddinExpress.OL
Imports System.Runtime.InteropServices
Imports OutlookUtils
Imports Zenbetra.API
Imports Zenbetra.Common.Win32
Imports ElveNix
Imports System.DirectoryServices
Imports Microsoft.Office.Core
Imports Newtonsoft.Json
Imports System.DirectoryServices.AccountManagement
Imports NLog
Imports Zenbetra.Common.Logging
Imports Zenbetra.Common.Windows
Imports System.Globalization

Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

    ''' <summary>
    ''' Fetches the closing inspector's item only to log and skip meeting responses and
    ''' cancellations; nothing else is done with the item here. The Finally releases the item's COM
    ''' reference so it is not held after the window closes.
    ''' </summary>
    Private Sub adxOutlookEvents_InspectorClose(ByVal sender As Object, ByVal inspector As Object, ByVal folderName As String) Handles adxOutlookEvents.InspectorClose
        'we dont care for what account lets keep this simple
        Dim myItem As Object = Nothing

        Try
            If Not DebuggingFlags.NO_ITEM_CONNECTION Then
                ' If the argument is not an Inspector, the cast throws and the outer Catch logs it
                ' as a general error.
                myItem = CType(inspector, Microsoft.Office.Interop.Outlook.Inspector).CurrentItem

                If TypeOf myItem Is Microsoft.Office.Interop.Outlook.MeetingItem _
                    Then
                    Dim aMeetingItem = CType(myItem, Microsoft.Office.Interop.Outlook.MeetingItem)
                    Try
                        Dim msgClass = aMeetingItem.MessageClass
                        ' Matching is by prefix, so any message class that begins with one of
                        ' these four strings is skipped. Declines, accepts, tentative replies and
                        ' cancellations are all treated alike.
                        If (Not String.IsNullOrWhiteSpace(msgClass) _
                        And (msgClass.StartsWith("IPM.Schedule.Meeting.Resp.Neg") _
                        Or msgClass.StartsWith("IPM.Schedule.Meeting.Resp.Pos") _
                        Or msgClass.StartsWith("IPM.Schedule.Meeting.Resp.Tent") _
                        Or msgClass.StartsWith("IPM.Schedule.Meeting.Canceled"))) Then
                            createLogEntry(LogEntryType.Info, $"InspectorClose: skipping a meeting item. The message class is {msgClass}")
                            Exit Sub
                        End If
                    Catch comex As COMException
                        'Probably caused by an invalid object.
                        createLogEntry(LogEntryType.Info, $"InspectorClose: {comex.Message}")
                        ' Exit Sub inside the Try still runs the outer Finally, so the item
                        ' fetched above is released on this path too.
                        Exit Sub
                    End Try

                End If

            Else
                ' With the flag set, no item is fetched; myItem stays Nothing and the Finally has
                ' nothing to release.
                createLogEntry(LogEntryType.Debug, "DebuggingFlags.NO_ITEM_CONNECTION", DebuggingFlags.NO_ITEM_CONNECTION)
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "General error", , ex)
        Finally
            ' Decrements the runtime callable wrapper's reference count so Outlook can free the
            ' item.
            If Not myItem Is Nothing Then Marshal.ReleaseComObject(myItem)
            myItem = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' True only for the two RDO_Offline_* strategies. Both live strategies and any value not
    ''' listed fall through with the default False.
    ''' </summary>
    Public ReadOnly Property IsBackGroundCheckEnabled As Boolean
        Get
            Dim result = False

            Select Case Settings.CheckMethod
                Case CheckEmailStrategy.RDO_Live, CheckEmailStrategy.OOM_Live
                    result = False
                Case CheckEmailStrategy.RDO_Offline_RDO_Live, CheckEmailStrategy.RDO_Offline_OOM_Live
                    result = True
            End Select

            Return result
        End Get
    End Property

    ''' <summary>
    ''' The order of the gates matters: the type filter, then the sandbox block, then the
    ''' meeting-response skip, then the strategy dispatch. Setting e.Cancel to True stops Outlook
    ''' from sending. An exception is logged and swallowed, so the send goes ahead unless Cancel was
    ''' already set.
    ''' </summary>
    Private Sub adxOutlookEvents_ItemSend(ByVal sender As Object, ByVal e As ADXOlItemSendEventArgs) _
            Handles adxOutlookEvents.ItemSend
        Try
            createLogEntry(LogEntryType.Info, $"Triggered Item Send Event at {DateTime.UtcNow.ToString("s")}")

            ' Only mail and meeting items are checked; every other item type returns here and is
            ' sent without any check.
            If Not TypeOf (e.Item) Is Microsoft.Office.Interop.Outlook.MeetingItem And Not TypeOf (e.Item) Is Microsoft.Office.Interop.Outlook.MailItem Then
                Exit Sub
            End If

            ' In sandbox mode without the sending option, every mail or meeting item is cancelled
            ' before any content check runs.
            If sandboxMode And Not enableSendingSandbox Then
                createLogEntry(LogEntryType.Debug, "sandboxmode enabled and enableSendingSandbox is FALSE")
                ZenbetraMessageBox("BEWARE: You are currently in Zenbetra Sandbox Mode but ""Enable Sending"" option is unchecked, therefore your email will not be sent." & vbCrLf & vbCrLf & "To send this email either switch off Sandbox Mode or check the ""Enable Sending"" option.",
                                  MsgBoxStyle.OkOnly, "Zenbetra")
                e.Cancel = True
                Exit Sub
            End If

            'Don't process inbound meeting requests as they will be intercepted and may be cancelled by the user.
            If (TypeOf e.Item Is Microsoft.Office.Interop.Outlook.MeetingItem) Then
                Dim aMeetingItem = CType(e.Item, Microsoft.Office.Interop.Outlook.MeetingItem)
                Dim msgClass = aMeetingItem.MessageClass
                ' This is the same prefix test as in InspectorClose. Items that match are sent
                ' with no check at all.
                If (Not String.IsNullOrWhiteSpace(msgClass) _
                    And (msgClass.StartsWith("IPM.Schedule.Meeting.Resp.Neg") _
                    Or msgClass.StartsWith("IPM.Schedule.Meeting.Resp.Pos") _
                    Or msgClass.StartsWith("IPM.Schedule.Meeting.Resp.Tent") _
                    Or msgClass.StartsWith("IPM.Schedule.Meeting.Canceled"))) Then
                    createLogEntry(LogEntryType.Info, $"ItemSend: skipping a meeting item. The message class is {msgClass}")
                    Exit Sub
                End If
            End If

            createLogEntry(LogEntryType.Debug, "ItemSend check method", Settings.CheckMethod)

            ' e.Cancel is passed to each helper. When a parameter is ByRef, VB copies the value
            ' back into the property, which is how a helper can stop the send.
            Select Case Settings.CheckMethod
                Case CheckEmailStrategy.OOM_Live
                    Helper.HandleItem_LiveOOM(e.Item, e.Cancel)
                Case CheckEmailStrategy.RDO_Live
                    Helper.HandleItemSend_LiveRDO(e.Item, e.Cancel)
                Case CheckEmailStrategy.RDO_Offline_OOM_Live
                    Helper.HandleItemSend_RDO_OOM(e.Item, e.Cancel)
                Case CheckEmailStrategy.RDO_Offline_RDO_Live
                    Helper.HandleItemSend_RDO_RDO(e.Item, e.Cancel)
                ' An unrecognised strategy falls back to the live OOM check, the same as OOM_Live.
                Case Else
                    Helper.HandleItem_LiveOOM(e.Item, e.Cancel)
            End Select
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "ItemSend: error", , ex)
        End Try

    End Sub

    ''' <summary>
    ''' entryIDCollection holds the new items' entry IDs separated by commas. The metric is
    ''' incremented before any gate, so it counts every event, including those that arrive while
    ''' syncing is not allowed.
    ''' </summary>
    Private Sub adxOutlookEvents_NewMailEx(ByVal sender As Object, ByVal entryIDCollection As String) _
            Handles adxOutlookEvents.NewMailEx

        Try
            createLogEntry(LogEntryType.Debug, "entryIDCollection", entryIDCollection)
            AppMetrics.Instance.Measure.Counter.Increment(NewMailCounter)
            If CanSync Then
                If startUpDone Then

                    createLogEntry(LogEntryType.Debug, "start", $"startUpDone: {startUpDone}, syncInProcess: {syncInProcess}")

                    If Settings.UseNewUploadQueuing Then
                        ' Splitting an empty string yields a single empty ID, which is still
                        ' passed to IsMailItemInPrimaryStore.
                        Dim ids As List(Of String) = entryIDCollection.Split(New Char() {","c}).ToList()

                        For Each id As String In ids
                            ' Only items in the primary store are queued, and one queued
                            ' notification is sent per enqueued ID.
                            If RDOHelper.IsMailItemInPrimaryStore(id) Then
                                SendReceiveEmailUploadWorker.UploadQueue.Enqueue(New EmailUploadMessageContext(id, True))
                                CurrentInstance.SendMessage(AddinModuleMessages.SendReceiveEmailUploadItemQueued)
                            End If
                        Next
                    Else
                        ' On the older path, a quick sync starts only if none is running; mail
                        ' that arrives during a sync starts nothing here.
                        If Not syncInProcess Then
                            createLogEntry(LogEntryType.Debug, "starting quick sync")
                            Syncing.sync_emails_start(True)
                        End If

                        createLogEntry(LogEntryType.Debug, "finish")
                    End If

                End If
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", , ex)
        End Try
    End Sub

    ''' <summary>
    ''' The loop polls every 100 ms and stops once the budget goes negative. Trace from 400: 300,
    ''' 200, 100, 0, then -100, which exits. That is five sleeps, so the wait is at most about 500
    ''' ms.
    ''' </summary>
    Private Sub HandleShutdown()
        Dim TimeoutInMilliseconds = 40 * 10
        Try
            ' Clearing this first makes NewMailEx, the ribbon buttons and Started treat the add-in
            ' as not started while teardown runs.
            startUpDone = False

            DebuggingFlags.OutlookSafeClosed = True

            ' The item-event connection is removed only if it is live, but the reference is
            ' dropped in either case.
            If outlookItemEvents IsNot Nothing AndAlso outlookItemEvents.IsConnected Then
                createLogEntry(LogEntryType.Debug, "Disconnecting from the previously connected item")
                outlookItemEvents.RemoveConnection()
            End If
            outlookItemEvents = Nothing

            If outlookDeletedItemEvents IsNot Nothing Then
                outlookDeletedItemEvents.RemoveConnection()
                outlookDeletedItemEvents.Dispose()
            End If

            If outlookSentItemEvents IsNot Nothing Then
                outlookSentItemEvents.RemoveConnection()
                outlookSentItemEvents.Dispose()
            End If

            'Shutdown quickly - we're being closed so we won't have much time.

            Try
                ' Each timer is stopped in its own Try, so one failure is logged and does not skip
                ' the remaining cleanup.
                If syncEmailsTimer IsNot Nothing Then
                    syncEmailsTimer.Stop()
                    syncEmailsTimer = Nothing
                End If
            Catch ex As Exception
                createLogEntry(LogEntryType.Error, "Error in syncing emails timer", , ex)
            End Try

            Try
                If cleanupTimer IsNot Nothing Then
                    cleanupTimer.Stop()
                    cleanupTimer = Nothing
                End If
            Catch ex As Exception
                createLogEntry(LogEntryType.Error, "Error in cleanup cleanupTimer", , ex)
            End Try

            Try
                If sendRecieveEmailTimer IsNot Nothing Then
                    sendRecieveEmailTimer.Stop()
                    sendRecieveEmailTimer.Dispose()
                    sendRecieveEmailTimer = Nothing
                End If
            Catch ex As Exception
                createLogEntry(LogEntryType.Error, "Error in cleanup sendRecieveEmailTimer", , ex)
            End Try

            Try
                If ruleSyncTimer IsNot Nothing Then
                    ruleSyncTimer.Stop()
                    ruleSyncTimer = Nothing
                End If
            Catch ex As Exception
                createLogEntry(LogEntryType.Error, "Error in cleanup ruleSyncTimer", , ex)
            End Try

            Try
                ZenbetraNotificationIcon.Instance.RemoveIcon()
            Catch ex As Exception
                createLogEntry(LogEntryType.Error, "Error in cleanup notifyIcon", , ex)
            End Try

            Try
                If BackgroundWorkers.SyncEmailsBackgroundWorker IsNot Nothing Then
                    If BackgroundWorkers.SyncEmailsBackgroundWorker.WorkerSupportsCancellation Then
                        ' CancelAsync only requests cancellation. The worker has to notice the
                        ' request and bring BackgroundWorkerIsBusy back to zero.
                        BackgroundWorkers.SyncEmailsBackgroundWorker.CancelAsync()
                    End If

                    ' Interlocked.Read gives an atomic read of the 64-bit busy counter that the
                    ' worker threads update.
                    Do While Interlocked.Read(BackgroundWorkerIsBusy) > 0
                        If TimeoutInMilliseconds < 0 Then
                            Exit Do
                        End If
                        TimeoutInMilliseconds -= 100
                        Thread.Sleep(100)
                    Loop
                End If
            Catch ex As Exception
                createLogEntry(LogEntryType.Error, "Error in cleanup SyncEmailsBackgroundWorker", , ex)
            End Try

            'Cleanup any ExplorerEvents object references:
            Try
                If explorer IsNot Nothing Then
                    Marshal.ReleaseComObject(explorer)
                    explorer = Nothing
                End If
            Catch ex As Exception
                createLogEntry(LogEntryType.Error, "Error in cleanup explorer", , ex)
            End Try

            'Cleanup any InspectorEventsNew object references:
            Try
                If inspectors IsNot Nothing Then
                    Marshal.ReleaseComObject(inspectors)
                    inspectors = Nothing
                End If
            Catch ex As Exception
                createLogEntry(LogEntryType.Error, "Error in cleanup inspectors", , ex)
            End Try

            'Cleanup any ExtendedMAPI sessions:
            Try
                Dim ExtendedMapiUtils As MAPIUtils = RedemptionLoader.new_MAPIUtils
                ExtendedMapiUtils.Cleanup()
            Catch ex As Exception
                createLogEntry(LogEntryType.Error, "Error in cleanup any ExtendedMAPI sessions", , ex)
            End Try

            ' Cancelling before Dispose signals everything observing the token. Any later use of
            ' the disposed source throws ObjectDisposedException.
            WindowsAPIManager.UIContext.CancellationTokenSource.Cancel()
            WindowsAPIManager.UIContext.CancellationTokenSource.Dispose()
            createLogEntry(LogEntryType.Info, "Shutdown completed.")
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "An error while trying to shutdown add-in subsystems.", , ex)
        Finally
            ' Flushing happens in the Finally, so shutdown messages are written even if teardown
            ' failed. Errors from the logger are ignored because there is nowhere left to report
            ' them.
            Try
                LogManager.Flush()
                LogManager.Shutdown()
            Catch e2 As Exception

            End Try
        End Try
    End Sub

    ''' <summary>
    ''' HandleShutdown runs from this event only when the configured behavior is CatchQuitEvent;
    ''' otherwise Quit just logs. The bare Catch swallows every error so quitting is never
    ''' interrupted.
    ''' </summary>
    Private Sub adxOutlookEvents_Quit(ByVal sender As Object, ByVal e As EventArgs) Handles adxOutlookEvents.Quit
        Try
            createLogEntry(LogEntryType.Info, "Quit Event started.")
            If OutlookShutdownBehavior = AddinExpress.MSO.OutlookShutdownBehavior.CatchQuitEvent Then
                HandleShutdown()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Each failed gate shows its own message. syncInProcess is set before RunWorkerAsync, so a
    ''' second click during the run gets the "in process" message. If the worker is already busy,
    ''' RunWorkerAsync throws and the error is logged.
    ''' </summary>
    Private Sub CR_AI_updateBtn_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl,
                                        ByVal pressed As Boolean) _
        Handles CR_AI_updateBtn.OnClick
        Try
            If startUpDone Then
                If Not syncInProcess Then
                    If CanSync Then
                        syncInProcess = True
                        manualSyncFlag = True
                        BackgroundWorkers.CheckEmailUpdateBackgroundWorker.RunWorkerAsync()
                    Else
                        ZenbetraMessageBox("Zenbetra cannot sync at this moment in time", MsgBoxStyle.OkOnly,
                                          "Zenbetra")
                    End If
                Else
                    ZenbetraMessageBox("Email data update is currently in process",
                                      MsgBoxStyle.OkOnly, "Zenbetra")
                End If
            Else
                ZenbetraMessageBox("Zenbetra still initialising", MsgBoxStyle.OkOnly,
                                  "Zenbetra")
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", , ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rule sync does not run here. The timer is re-armed to fire after one second, and
    ''' manualSyncFlagRB marks that run as user-requested.
    ''' </summary>
    Private Sub updateRulesBtn_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl,
                                       ByVal pressed As Boolean) _
        Handles updateRulesBtn.OnClick
        Try
            If startUpDone Then
                If Settings.HasRuleBuilder Then
                    If Not syncRulesInProcess Then
                        ' TimeSpan(0, 0, 1) means zero hours, zero minutes and one second.
                        ruleSyncTimer.Interval = New TimeSpan(0, 0, 1)
                        ruleSyncTimer.IsEnabled = True
                        manualSyncFlagRB = True
                        ruleSyncTimer.Start()
                    Else
                        ZenbetraMessageBox("Rule sync is currently in process",
                                          MsgBoxStyle.OkOnly, "Zenbetra")
                    End If
                Else
                    ZenbetraMessageBox("Zenbetra RuleBuilder has not yet been activated",
                                      MsgBoxStyle.OkOnly, "Zenbetra")
                End If
            Else
                ZenbetraMessageBox("Zenbetra still initialising", MsgBoxStyle.OkOnly,
                                  "Zenbetra")
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", , ex)
        End Try
    End Sub

    ''' <summary>
    ''' control.Context is expected to be a compose inspector. From any other ribbon context the
    ''' cast or CurrentItem fails, and the user is told to open a compose window.
    ''' </summary>
    Private Sub TestEmailBtn_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl,
                                     ByVal pressed As Boolean) _
        Handles TestEmailBtn.OnClick

        Dim myMailItem As Object = Nothing
        Dim myInspector As Microsoft.Office.Interop.Outlook.Inspector = Nothing
        Try
            myInspector = control.Context
            myMailItem = myInspector.CurrentItem
            Checker.CheckEmailTest(myMailItem)
        Catch ex As Exception
            ZenbetraMessageBox("Error trying to test email, you must be in an email compose window", MsgBoxStyle.OkOnly,
                              "Zenbetra")
            createLogEntry(LogEntryType.Error, "general error", , ex)
        Finally
            ' The item is released before the inspector that supplied it, and both are released on
            ' success and on failure.
            If myMailItem IsNot Nothing Then
                Marshal.ReleaseComObject(myMailItem)
                myMailItem = Nothing
            End If
            If myInspector IsNot Nothing Then
                Marshal.ReleaseComObject(myInspector)
                myInspector = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' These properties hand out the module's own synchronization objects so other code can wait on
    ''' or signal them. A ManualResetEvent stays signalled until Reset is called.
    ''' </summary>
    Public ReadOnly Property StatisticsDaemonResetEvent As System.Threading.ManualResetEvent
        Get
            Return _mreStatisticsDaemon
        End Get
    End Property

    Public ReadOnly Property ConnectionManualEvent As System.Threading.ManualResetEvent
        Get
            Return _connectionRoutineEvent
        End Get
    End Property

    Public ReadOnly Property OfflineSendStartedManualEvent As System.Threading.ManualResetEvent
        Get
            Return _offlineSendStartedRoutineEvent
        End Get
    End Property

    Public ReadOnly Property ComplianceManualEvent As System.Threading.ManualResetEvent
        Get
            Return _complianceSendRoutineEvent
        End Get
    End Property

    Public ReadOnly Property ReportItemsManualEvent As System.Threading.ManualResetEvent
        Get
            Return _reportItemsRoutineEvent
        End Get
    End Property

    ''' <summary>
    ''' Unlike the manual events above, an AutoResetEvent releases a single waiter and then resets
    ''' itself.
    ''' </summary>
    Public ReadOnly Property EmailSyncAutoResetEvent As System.Threading.AutoResetEvent
        Get
            Return _emailSyncAutoResetEvent
        End Get
    End Property

    ''' <summary>
    ''' Reflects startUpDone, so it becomes False again as soon as HandleShutdown starts.
    ''' </summary>
    Public ReadOnly Property Started As Boolean
        Get
            Return startUpDone
        End Get
    End Property

    ''' <summary>
    ''' Office collections are 1-based, hence the loop from 1 to Count. The upper bound is evaluated
    ''' once, when the loop starts. Each add-in is read in its own Try, so a failing entry logs a
    ''' warning and the loop continues.
    ''' </summary>
    Public Sub LogCOMAddins()

        If OutlookApp IsNot Nothing Then
            Dim comAddins As COMAddIns = Nothing
            Dim comAddin As COMAddIn = Nothing

            Try
                comAddins = OutlookApp.COMAddIns

                If Not comAddins Is Nothing Then

                    If comAddins.Count > 0 Then
                        Dim i As Integer

                        For i = 1 To comAddins.Count
                            Try
                                comAddin = comAddins.Item(i)
                                If Not comAddin Is Nothing Then
                                    ' The Enabled value in the log line is the add-in's Connect
                                    ' property.
                                    createLogEntry(LogEntryType.Info, $"ProgId: {comAddin.ProgId}, Enabled: {comAddin.Connect}, Description: {comAddin.Description}, Guid: {comAddin.Guid}, Creator: {comAddin.Creator}")
                                End If

                            Catch ex As Exception
                                createLogEntry(LogEntryType.Warning, $"Error COM Addin #{i} Ex:{ex} ")
                            Finally
                                ' Each add-in is released at the end of its own iteration, before
                                ' comAddin is reused for the next index.
                                If Not comAddin Is Nothing Then
                                    Marshal.ReleaseComObject(comAddin)
                                    comAddin = Nothing
                                End If
                            End Try
                        Next
                    End If
                End If


            Catch ex As Exception
                createLogEntry(LogEntryType.Error, System.Reflection.MethodBase.GetCurrentMethod().Name, , ex)
            Finally
                ' The collection is released last, after every item taken from it has been
                ' released.
                If Not comAddins Is Nothing Then
                    Marshal.ReleaseComObject(comAddins)
                    comAddins = Nothing
                End If
            End Try
        End If
    End Sub

    Private Sub adxOutlookEvents_Startup(ByVal sender As Object, ByVal e As EventArgs) Handles adxOutlookEvents.Startup
        Try
            createLogEntry(LogEntryType.Debug)

            ' LanguageID returns the UI language as a numeric locale identifier, which is turned
            ' into a culture only to log its English name.
            Dim uiLanguageCode As Integer = OutlookApp.LanguageSettings.LanguageID(MsoAppLanguageID.msoLanguageIDUI)
            ' If the identifier is not a known culture, this constructor throws. The Catch then
            ' skips the add-in listing and the shutdown-behavior log line below.
            Dim culture As CultureInfo = New CultureInfo(uiLanguageCode)
            createLogEntry(LogEntryType.Info, "Outlook UI language", culture.EnglishName, Nothing, Nothing)

            LogCOMAddins()

            createLogEntry(LogEntryType.Info, "Outlook Shutdown Behavior: ", OutlookShutdownBehavior.ToString())

        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "", , ex)
        End Try
    End Sub

End Class
