' Runs one email check against a time limit while deciding whether to show a progress pane.
' TimeoutCheck starts three tasks in a fixed order (the API check, a timeout countdown and a
' banner delay) and acts on whichever finishes first. The countdown and the banner delay both
' yield an empty string, so a blank result counts as a timeout and ends in a WebException. When
' the banner delay wins, the pane is shown, and MinimumBannerLifetimeAsync keeps it up for a
' minimum time before closing it and handing back the first finished result. Each call, whether it
' succeeds or fails, posts one metric record and increments the call counter.
Imports ZenmeTroAPI
Imports System.Net
Imports System.Threading
Imports Zenbetra.API.Model.Telemetry.V1.Metrics
Imports Zenbetra.Common.Logging

Public Module BackgroundCheck

   ''' <summary>
   ''' Counters reset on each report, so reported values count only the calls since the previous
   ''' report; this one is incremented in the Finally of every TimeoutCheck call.
   ''' </summary>
   Private ReadOnly CheckEmailCounter = New App.Metrics.Counter.CounterOptions() With {.Name = "Check Email Count", .MeasurementUnit = App.Metrics.Unit.Items, .ResetOnReporting = True}
   ''' <summary>
   ''' Incremented only on the forced-timeout path, just before the WebException is thrown.
   ''' </summary>
   Private ReadOnly CheckEmailTimeoutCounter = New App.Metrics.Counter.CounterOptions() With {.Name = "Check Email Timeout Count", .MeasurementUnit = App.Metrics.Unit.Items, .ResetOnReporting = True}

   Public Function TimeoutCheck(ByVal checkEmailInput As af.checkEmailBus, ByRef email As af.emailData) As String     'RETURN MUST NOT BE STATIC
      Dim result As String
      ' VB declares the upper bound here, so the array holds three tasks. The indexes are fixed: 0
      ' is the check, 1 the timeout and 2 the banner delay, and the index returned by WaitAny is
      ' compared against 2.
      Dim tasks(2) As Task(Of String)

      ' Two separate sources let a successful check stop the countdown and a timeout cancel the
      ' check, each without affecting the other.
      Dim tokenSourceTimeout As New CancellationTokenSource
      Dim tokenSourceCheck As New CancellationTokenSource

      Dim ctTimeout As CancellationToken = tokenSourceTimeout.Token
      Dim ctCheck As CancellationToken = tokenSourceCheck.Token

      Dim checkResult As String = String.Empty
      ' A lambda cannot use a ByRef parameter, so the check works on this local copy, which is
      ' written back to email after the wait.
      Dim backgroundEmail = email

      Dim uiWatch = New Stopwatch()
      Dim checkWatch = New Stopwatch()

      Dim metric As New GenericMetric(CR_Token, UserName, versionID)
      ' Starts as Error so that any exception path reports Error; only the success and timeout
      ' branches overwrite it.
      metric.Add("check_state", "Error")
      metric.Add("progress_ui_shown", False)
      metric.Add("num_attachments", checkEmailInput.emailAttachments.Count)
      metric.Add("tracking_id", checkEmailInput.TS_tracking_ID)

      Try
         createLogEntry(LogEntryType.DebugInfo, "creating tasks", "", Nothing, "", "")
         ' The token given to StartNew only stops the task from starting if it is already
         ' cancelled; the running check sees cancellation only through its ct argument.
         tasks(0) = Task(Of String).Factory.StartNew(Function() CheckEmailTask(checkEmailInput, backgroundEmail, ctCheck), ctCheck)

         'Start check time measurement
         checkWatch.Start()

         createLogEntry(LogEntryType.DebugInfo, "started check", "", Nothing, "", "")
         tasks(1) = Task(Of String).Factory.StartNew(Function() TimeoutTask(checkEmailInput, ctTimeout), ctTimeout)
         createLogEntry(LogEntryType.DebugInfo, "started timeout", "", Nothing, "", "")
         ' With the scanning UI on, the delay goes through GenerateProgressUITiming, so a missing
         ' setting, or one of 100 ms or less, becomes 3000 ms.
         If Settings.HasAttachmentContentScanningUI Then
            tasks(2) = DelayBannerAsync(GenerateProgressUITiming(Settings.ProgressUIActivationDelay))
         Else
            ' A delay of -1 ms makes Task.Delay wait forever, so index 2 can never win and the
            ' pane is never shown.
            tasks(2) = DelayBannerAsync(TimeSpan.FromMilliseconds(-1))
         End If

         createLogEntry(LogEntryType.DebugInfo, "started delay banner task", "", Nothing, "", "")

         ' Blocks until the first of the three tasks finishes and returns its index; the other
         ' tasks keep running.
         Dim completedTask = Task.WaitAny(tasks)
         createLogEntry(LogEntryType.DebugInfo, "finished task index", completedTask, Nothing, "", "")
         If completedTask = 2 Then
            'The check is taking long, try to show the progress ui

            metric("progress_ui_shown") = True

            ' Polls on its own thread so that Display below is not blocked while waiting for the
            ' pane.
            'Wait for our check of the user is complete, we don't count the UI starting time as part of the check time since it shouldn't add much
            Dim uiTask = MinimumBannerLifetimeAsync(tasks(0), tasks(1), GenerateProgressUITiming(Settings.ProgressUIMinimumUptime))

            Dim updatePane As New System.Threading.Thread(New ThreadStart( _
                                   Sub()
                                      'Keep waiting for the Pane to be visible, until the pane lifetime has ended.
                                      While Not SimpleAttachmentScanningProgressIndicator.Pane.IsVisible() AndAlso Not uiTask.IsCompleted
                                         Thread.Sleep(TimeSpan.FromMilliseconds(100))
                                      End While
                                      'Once the Pane is visible tell it to show a progressbar with no percentage.
                                      If SimpleAttachmentScanningProgressIndicator.Pane.IsVisible() Then
                                         SimpleAttachmentScanningProgressIndicator.Pane.Report()
                                      End If
                                   End Sub))
            ' A background thread does not keep the process alive if it is still polling at exit.
            updatePane.IsBackground = True
            updatePane.Start()

            ' uiWatch spans the display call plus the wait, so progress_ui_uptime_ms includes the
            ' minimum lifetime and any further time until check or timeout finished.
            uiWatch.Start()
            DisplayProgressPane()

            ' Returns only after MinimumBannerLifetimeAsync has waited its minimum, seen check or
            ' timeout finish and closed the pane; a fault there surfaces here wrapped in an
            ' AggregateException.
            uiTask.Wait()
            result = uiTask.Result
            uiWatch.Stop()

            metric.Add("progress_ui_uptime_ms", uiWatch.ElapsedMilliseconds)
         Else
            'Wait for the result from the first call to the api
            result = tasks(completedTask).Result

         End If
         ' check_time_ms runs from just after the check starts through either branch, so in the
         ' pane branch it includes the pane's minimum lifetime.
         checkWatch.Stop()
         metric.Add("check_time_ms", checkWatch.ElapsedMilliseconds)

         createLogEntry(LogEntryType.DebugInfo, $"Results is {result}", "", Nothing, "", "")

         ' Blank means either the timeout task won or the check itself returned blank; both cases
         ' are treated as a timeout below.
         If Not String.IsNullOrWhiteSpace(result) Then
            'Cancel the timeout task
            tokenSourceTimeout.Cancel()
            metric("check_state") = "Success"
         End If

         ' Written back before the timeout test, so the caller's email reflects whatever the check
         ' stored even when a WebException follows.
         email = backgroundEmail

         If String.IsNullOrWhiteSpace(result) Then
            'Cancel our current CheckEmail call
            tokenSourceCheck.Cancel()

            metric("check_state") = "Timeout"
            AppMetrics.Instance.Measure.Counter.Increment(CheckEmailTimeoutCounter)
            ' This exception is caught by the Catch below and, because it has no inner exception,
            ' is rethrown as is.
            Throw New WebException("Forced timeout", WebExceptionStatus.Timeout)
         End If

         Return result

      Catch ex As Exception
         ' Task.Result wraps task failures in an AggregateException; rethrowing the inner
         ' exception gives the caller the check's own error instead of the wrapper.
         If ex.InnerException Is Nothing Then
            Throw ex
         Else
            Throw ex.InnerException
         End If
      Finally
         AppMetrics.Instance.Measure.Counter.Increment(CheckEmailCounter)
         ' Metrics are posted once per call, exceptions included; the log type is MetricsDebug
         ' only when both the scanning UI and content scanning are on.
         PostMetrics(IIf(Settings.HasAttachmentContentScanningUI AndAlso Settings.HasAttachmentContentScanning, LogEntryType.MetricsDebug, LogEntryType.Metrics), metric, "Metrics")
         ' Token sources are disposed on every exit path, while the tasks may still be running.
         If tokenSourceTimeout IsNot Nothing Then
            tokenSourceTimeout.Dispose()
            tokenSourceTimeout = Nothing
         End If
         If tokenSourceCheck IsNot Nothing Then
            tokenSourceCheck.Dispose()
            tokenSourceCheck = Nothing
         End If
      End Try

   End Function

   ''' <summary>
   ''' Shows the progress window of a slow check. It stands apart from TimeoutCheck, which names no
   ''' WPF class then: where the window's class can't load, only this call fails.
   ''' </summary>
   Private Sub DisplayProgressPane()
      SimpleAttachmentScanningProgressIndicator.Pane.Display(New Zenbetra.Outlook.WPF.ViewModels.PopUpProgressBarContext(Settings.WarningIcon))
   End Sub

   ''' <summary>
   ''' Runs on a pool thread started by TimeoutCheck and picks the API call by setting; only the
   ''' newer call is handed the token. Elapsed time is posted in the Finally, so a failed call is
   ''' still measured, and its exception reaches TimeoutCheck through Task.Result.
   ''' </summary>
   Public Function CheckEmailTask(ByVal checkEmailInput As af.checkEmailBus, ByRef email As af.emailData, ByRef ct As CancellationToken)
      Dim checkResult As String = String.Empty

      Dim watch = New Stopwatch()

      Dim metric As New GenericMetric(CR_Token, UserName, My.Application.Info.Version.ToString())

      createLogEntry(LogEntryType.DebugInfo, "Starting background check", "", Nothing, "", "")

      watch.Start()

      Try
         If Settings.FoundationCheckEnabled Then
            'The current foundation checking logic
            checkResult = ZenmeTroAPI_global.CheckEmail(checkEmailInput, email)
         Else
            'The newest checkEmail API also checking the foundation.
            checkResult = ZenmeTroAPI_global.checkEmail_new3(checkEmailInput, email, ct)
         End If
      Finally
         watch.Stop()

         metric.Add("emailCheckedInMS", watch.Elapsed.TotalMilliseconds)

         PostMetrics(LogEntryType.Metrics, metric, "Metrics")
      End Try

      Return checkResult

   End Function

   ''' <summary>
   ''' Counts the total timeout down in 100 equal slices, checking for cancellation after each one,
   ''' and always returns an empty string, which TimeoutCheck reads as a timeout. For example, a
   ''' calculated 1500 ms sleeps 15 ms a hundred times, and a cancellation is noticed at most one
   ''' slice late.
   ''' </summary>
   Public Function TimeoutTask(ByVal checkEmailInput As af.checkEmailBus, ByVal ct1 As CancellationToken)
      Dim totalWaitedTime As Integer = 0

      ' The calculator combines the general and attachment timeouts with the attachment count and
      ' the processedLive flag; the ?. operator passes Nothing as the count when the attachment
      ' list is Nothing.
      Dim timeout As Integer = CInt(New CheckTimeoutCalculator(Settings.CheckTimeout, Settings.AttachmentOptions.Timeout, Settings.HasAttachmentContentScanning, checkEmailInput.emailAttachments?.Count, checkEmailInput.processedLive).CalculateTotalTimeout().TotalMilliseconds)
      createLogEntry(LogEntryType.Metrics, $"Timeout Set: {timeout} ms, ProcessedLive: {checkEmailInput.processedLive}", "", Nothing, "", "")

      While totalWaitedTime < timeout
         System.Threading.Thread.Sleep(timeout / 100)
         totalWaitedTime += timeout / 100
         If ct1.IsCancellationRequested Then
            createLogEntry(LogEntryType.Debug, "Cancelling timeout", totalWaitedTime & " / " & timeout, Nothing, "", "")
            Exit While
         End If
      End While

      Return String.Empty
   End Function

   ''' <summary>
   ''' Gives the pane up to three chances to become visible, sleeping 3000, 1500 and 750 ms (at most
   ''' 5250 ms in all), and then closes it whether it became visible or not. The logged attempt
   ''' count is 1 when the pane was already visible.
   ''' </summary>
   Public Sub TryClosePane(ByVal uiPane As IProgressPane)
      Dim waitAttempts = 1
      Dim waitTime = 3000

      While Not uiPane.IsVisible() AndAlso waitAttempts < 4
         Thread.Sleep(TimeSpan.FromMilliseconds(waitTime))
         waitAttempts += 1
         waitTime = waitTime / 2
      End While

      createLogEntry(LogEntryType.Metrics, $"Attempts to wait for pane to become visible: {waitAttempts}, closing now", "", Nothing, "", "")
      uiPane.Close()
   End Sub

   ''' <summary>
   ''' A null value, or any value up to 100 ms, falls back to 3000 ms; for example, 50 gives 3000 ms
   ''' and 500 gives 500 ms.
   ''' </summary>
   Public Function GenerateProgressUITiming(ByVal timing As Integer?) As TimeSpan
      Dim result As TimeSpan
      Dim theDefault = 3000
      Dim minTiming = 100

      If timing Is Nothing OrElse timing.Value <= minTiming Then
         result = TimeSpan.FromMilliseconds(theDefault)
      Else
         result = TimeSpan.FromMilliseconds(timing.Value)
      End If

      Return result
   End Function

   ''' <summary>
   ''' Returns an empty string only so that it fits the Task(Of String) array; when this task wins,
   ''' the result is taken from the pane path instead.
   ''' </summary>
   Public Async Function DelayBannerAsync(ByVal delay As TimeSpan) As Task(Of String)
      Await Task.Delay(delay)
      Return String.Empty
   End Function

   ''' <summary>
   ''' The minimum delay runs first, so the pane stays up at least that long even if the check has
   ''' already finished; after that, it returns as soon as the check or the timeout is done. The
   ''' pane is closed before the result is read, so a faulted check still closes the pane before
   ''' this task faults.
   ''' </summary>
   Private Async Function MinimumBannerLifetimeAsync(ByVal checkTask As Task(Of String), ByVal timeoutCheckTask As Task(Of String), ByVal minimumLifetime As TimeSpan) As Task(Of String)
      'Keep the progress ui up for at least the minimum time
      Await Task.Delay(minimumLifetime)
      Dim finishedTask = Await Task.WhenAny(checkTask, timeoutCheckTask)
      TryClosePane(SimpleAttachmentScanningProgressIndicator.Pane)
      Return finishedTask.Result
   End Function
End Module
