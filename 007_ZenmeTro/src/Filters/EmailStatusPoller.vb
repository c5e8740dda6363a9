Imports System.Collections.Concurrent
Imports System.Threading
Imports App.Metrics
Imports NLog
Imports Zenbetra.API
Imports Zenbetra.API.Model.Scribe.V1.Emails.Status

Namespace Global.Zenbetra.Outlook.Filters

    ''' <summary>
    ''' Receives the statuses the service has finished with, keyed by the item's entry ID.
    ''' </summary>
    Public Delegate Sub EmailStatusDelegate(data As Dictionary(Of String, EmailStatus))

    ''' <summary>
    ''' True while the item should stay on the fast queue (it is the one the user looks at).
    ''' </summary>
    Public Delegate Function KeepAliveDelegate(entryId As String) As Boolean

    Public Interface IEmailStatusPoller
        Sub AddToFastQueue(entryId As String, emailId As String)
        Sub AddRangeToQueue(items As Dictionary(Of String, String), Optional delayMs As Integer = 0)
    End Interface

    ''' <summary>
    ''' Polls the service's email status endpoint for queued emails. The fast queue holds the item
    ''' the user has open and is polled every interval; the slow queue holds the rest; an item still
    ''' pending after the settings' item lifetime moves to the old queue, polled every tenth round.
    ''' Statuses other than Checking are handed to the callback and leave the queues.
    ''' </summary>
    Public Class EmailStatusPoller
        Implements IEmailStatusPoller

        Private Class QueueItem
            Public EntryId As String
            Public EmailId As String
            Public Added As Date
            Public NotBefore As Date
        End Class

        Private ReadOnly _client As ApiClient
        Private ReadOnly _remoteLog As ILogger
        Private ReadOnly _localLog As ILogger
        Private ReadOnly _callback As EmailStatusDelegate
        Private ReadOnly _keepAlive As KeepAliveDelegate
        Private ReadOnly _interval As Integer
        Private ReadOnly _thresholdBaseSize As Integer
        Private ReadOnly _thresholdRatio As Integer
        Private ReadOnly _metrics As IMetrics
        Private ReadOnly _fast As New ConcurrentDictionary(Of String, QueueItem)
        Private ReadOnly _slow As New ConcurrentDictionary(Of String, QueueItem)
        Private ReadOnly _old As New ConcurrentDictionary(Of String, QueueItem)
        Private ReadOnly _wake As New AutoResetEvent(False)
        Private _thread As Thread
        Private _round As Integer

        Public Sub New(client As ApiClient, remoteLog As ILogger, localLog As ILogger, callback As EmailStatusDelegate, keepAlive As KeepAliveDelegate,
                       interval As Integer, thresholdBaseSize As Integer, thresholdRatio As Integer, metrics As IMetrics)
            _client = client
            _remoteLog = remoteLog
            _localLog = localLog
            _callback = callback
            _keepAlive = keepAlive
            _interval = Math.Max(interval, 100)
            _thresholdBaseSize = thresholdBaseSize
            _thresholdRatio = thresholdRatio
            _metrics = metrics
        End Sub

        Public Sub AddToFastQueue(entryId As String, emailId As String) Implements IEmailStatusPoller.AddToFastQueue
            Dim dummy As QueueItem = Nothing
            _slow.TryRemove(emailId, dummy)
            _old.TryRemove(emailId, dummy)
            _fast(emailId) = New QueueItem With {.EntryId = entryId, .EmailId = emailId, .Added = Date.UtcNow, .NotBefore = Date.UtcNow}
            Start()
            _wake.Set()
        End Sub

        ''' <summary>
        ''' Queues entry ID → email ID pairs on the slow queue, polled no sooner than delayMs from now.
        ''' </summary>
        Public Sub AddRangeToQueue(items As Dictionary(Of String, String), Optional delayMs As Integer = 0) Implements IEmailStatusPoller.AddRangeToQueue
            Dim notBefore = Date.UtcNow.AddMilliseconds(delayMs)
            For Each kvp In items
                If Not _fast.ContainsKey(kvp.Value) Then
                    _slow(kvp.Value) = New QueueItem With {.EntryId = kvp.Key, .EmailId = kvp.Value, .Added = Date.UtcNow, .NotBefore = notBefore}
                End If
            Next
            Start()
        End Sub

        Public ReadOnly Property QueuedCount As Integer
            Get
                Return _fast.Count + _slow.Count + _old.Count
            End Get
        End Property

        Private Sub Start()
            SyncLock _wake
                If _thread Is Nothing Then
                    _thread = New Thread(AddressOf Run) With {.IsBackground = True, .Name = NameOf(EmailStatusPoller)}
                    _thread.Start()
                End If
            End SyncLock
        End Sub

        Private Sub Run()
            While True
                Try
                    PollOnce()
                Catch ex As Exception
                    _localLog.Error(ex, "Email status polling failed")
                End Try
                ' Past the threshold size the rounds are spaced by the threshold ratio (percent).
                Dim wait = If(QueuedCount > _thresholdBaseSize, _interval * Math.Max(_thresholdRatio, 100) \ 100, _interval)
                _wake.WaitOne(wait)
            End While
        End Sub

        ''' <summary>
        ''' One round: ages slow items into the old queue, polls each due queue and hands the
        ''' finished statuses to the callback.
        ''' </summary>
        Public Sub PollOnce()
            _round += 1
            Dim lifetime = TimeSpan.FromMilliseconds(If(ZenmeTro.Module1.Settings.StatusPollItemLifetime > 0, ZenmeTro.Module1.Settings.StatusPollItemLifetime, 120000))
            For Each item In _slow.Values.ToList()
                If Date.UtcNow - item.Added > lifetime Then
                    Dim moved As QueueItem = Nothing
                    If _slow.TryRemove(item.EmailId, moved) Then _old(item.EmailId) = moved
                End If
            Next

            Dim finished As New Dictionary(Of String, EmailStatus)
            Poll(_fast, PollerType.fast_poller, finished)
            Poll(_slow, PollerType.slow_poller, finished)
            If _round Mod 10 = 0 Then Poll(_old, PollerType.old_poller, finished)

            ' The fast queue keeps only the item the user still looks at.
            For Each item In _fast.Values.ToList()
                If Not _keepAlive(item.EntryId) Then
                    Dim moved As QueueItem = Nothing
                    If _fast.TryRemove(item.EmailId, moved) Then _slow(item.EmailId) = moved
                End If
            Next

            If finished.Count > 0 Then _callback(finished)
        End Sub

        Private Sub Poll(queue As ConcurrentDictionary(Of String, QueueItem), pollerType As PollerType, finished As Dictionary(Of String, EmailStatus))
            Dim due = queue.Values.Where(Function(i) i.NotBefore <= Date.UtcNow).ToList()
            If due.Count = 0 Then Return
            Dim response = _client.GetEmailStatusAsync(due.Select(Function(i) i.EmailId).ToList(), pollerType).Result
            If Not response.IsSuccessful OrElse response.DeserialisedResponse Is Nothing Then
                _remoteLog.Warn("Email status poll failed ({0})", pollerType)
                Return
            End If
            For Each status In response.DeserialisedResponse.Emails
                Dim item As QueueItem = Nothing
                If status.Status <> EmailStatusType.Checking AndAlso queue.TryRemove(status.Id, item) Then
                    finished(item.EntryId) = status
                End If
            Next
            _localLog.Debug("Polled {0} emails on the {1}, {2} finished", due.Count, pollerType, finished.Count)
        End Sub
    End Class

End Namespace
