' Tracks whether the machine has network and internet access and tells the add-in when either
' changes. Initialize stores a cancellation token, runs a first check on the thread pool, then
' subscribes to the NetworkChange address and availability events. Each event reruns
' RefreshNetworkAndInternetAvailable, which compares fresh readings with the shared flags and
' posts InternetConnectionTurnedOff or InternetConnectionTurnedOn to AddinModule.CurrentInstance
' on a transition. Reachability comes from the lazily built singleton's
' CheckForInternetConnection, which calls the Zenbetra endpoint under a lock. A loss records
' _lostConnectionDate and sets _wasConnectionLost, which IsSyncRequired later consumes to decide
' whether the outage needs a re-sync.
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Text
Imports System.Threading
Imports Zenbetra.Common.Logging
Imports NLog
Imports Zenbetra.API

Public Class InternetConnectionWatcher
    Implements IDisposable

    'This variable holds the date when the internet connection was lost
    Private Shared _lostConnectionDate As DateTime


    ''' <summary>
    ''' Written only through OfflineStateDate; IsOfflineSyncRequired measures the Exchange outage
    ''' from this value rather than from _lostConnectionDate.
    ''' </summary>
    Private Shared _offlineStateDate As DateTime
    ''' <summary>
    ''' Shared by the first check and both event handlers, so cancelling it ends the startup wait
    ''' loop and stops new refresh tasks from starting.
    ''' </summary>
    Private Shared _cancellationToken As CancellationToken

    ''' <summary>
    ''' Private so the only instance is the one _lazy creates. _client is later only null-checked by
    ''' CanConnectToUrl, so after Dispose that method returns False without making a request.
    ''' </summary>
    Private Sub New()

        _log = My.LogManager.Local
        _client = New WebClient()
        _client.CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.BypassCache)
        Results = New InternetConnectionResults(InternetConnectionCheckOptions.None)
    End Sub

    'Starts a new backgroup task
    Public Shared Async Sub Initialize(token As CancellationToken)
        _cancellationToken = token

        ' The initializer is an Async Sub, so this awaited task completes when it reaches its
        ' first Await; the handlers below can therefore be attached while the wait loop is still
        ' running.
        Await Task.Run(Sub() InitializeNetworkAndInternetVariables(), _cancellationToken)

        AddHandler Net.NetworkInformation.NetworkChange.NetworkAddressChanged, AddressOf AddressChangedCallback
        AddHandler Net.NetworkInformation.NetworkChange.NetworkAvailabilityChanged, AddressOf NetworkAvailabilityCallback
    End Sub

    Private Shared _isNetworkAvailable As Boolean
    ''' <summary>
    ''' Nullable so IsInternetAvailable can report Nothing until the first check or refresh assigns
    ''' a value.
    ''' </summary>
    Private Shared _isInternetAvailable As Boolean?

    Private Shared Async Sub InitializeNetworkAndInternetVariables()
        Try
            _isNetworkAvailable = IsNetworkAvailable()
            ' Goes through Instance, so the first call here creates the singleton and its
            ' WebClient.
            _isInternetAvailable = Instance.CheckForInternetConnection(InternetConnectionCheckOptions.Everything)

            Dim failedAttempts As Integer = 0
            ' Only a reachable internet at startup needs announcing; with no connection nothing is
            ' sent, and a later refresh sends TurnedOn when access appears.
            If _isInternetAvailable Then
                'Looping for a maximum of 100 seconds (100 times * 1 second) until AddinModule.CurrentInstance is initialized.
                While AddinModule.CurrentInstance Is Nothing
                    failedAttempts += 1
                    My.LogManager.Local.Info("AddinModule.CurrentInstance Is Nothing. Delaying the retry for one second.")

                    Await Task.Delay(1000, _cancellationToken)
                    If failedAttempts >= 100 Then
                        My.LogManager.Local.Info("AddinModule.CurrentInstance Is Nothing. Stopping the retry loop after trying 100 times.")
                        Exit While
                    End If
                End While
                Dim currentInstance = AddinModule.CurrentInstance
                ' Still Nothing after the retries means no message is sent and the loss state is
                ' left untouched.
                If currentInstance IsNot Nothing Then
                    ' Resets the loss marker so a later IsSyncRequired does not count time from an
                    ' earlier loss.
                    _lostConnectionDate = DateTime.UtcNow
                    _wasConnectionLost = False
                    currentInstance.SendMessage(AddinModuleMessages.InternetConnectionTurnedOn, IntPtr.Zero, IntPtr.Zero)
                End If
            End If
        Catch ex As TaskCanceledException
            Try
                If ex.Task.IsCanceled Then
                    My.LogManager.Local.Info("The InitializeNetworkAndInternetVariables sub has just been interrupted.")
                End If
            Catch innerEx As Exception
                'do nothing
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Both this handler and NetworkAvailabilityCallback do the same work.
    ''' RefreshNetworkAndInternetAvailable catches its own exceptions, so what reaches the Catch
    ''' here comes from starting or awaiting the task, such as a cancelled token.
    ''' </summary>
    Private Shared Async Sub AddressChangedCallback(ByVal sender As Object, ByVal e As EventArgs)
        Try
            createLogEntry(LogEntryType.Warning, $"A network address has been changed at {DateTime.UtcNow.ToString("s")}", "", Nothing, "", "")
            Await Task.Run(Sub() RefreshNetworkAndInternetAvailable(), _cancellationToken)
        Catch ex As System.Exception
            My.LogManager.Local.Error("The RefreshNetworkAndInternetAvailable task has fired an exception.")
            If TypeOf ex Is AggregateException Then
                My.LogManager.Local.Debug("The RefreshNetworkAndInternetAvailable task has fired an aggregated exception.")
                Dim aggException As AggregateException = CType(ex, AggregateException)
                For Each innerExc In aggException.InnerExceptions
                    If TypeOf innerExc Is TaskCanceledException Then
                        My.LogManager.Local.Debug("Unable to compute mean: {0}", CType(innerExc, TaskCanceledException).Message)
                    Else
                        My.LogManager.Local.Debug("Exception: " + innerExc.GetType().Name)
                    End If
                Next
            End If
        End Try
    End Sub

    Private Shared Async Sub NetworkAvailabilityCallback(ByVal sender As Object, ByVal e As NetworkAvailabilityEventArgs)
        Try
            createLogEntry(LogEntryType.Warning, $"Network availability has been changed at {DateTime.UtcNow.ToString("s")}", "", Nothing, "", "")
            Await Task.Run(Sub() RefreshNetworkAndInternetAvailable(), _cancellationToken)
        Catch ex As System.Exception
            My.LogManager.Local.Error("The NetworkAvailabilityCallback task has fired an exception.")
            If TypeOf ex Is AggregateException Then
                My.LogManager.Local.Debug("The NetworkAvailabilityCallback task has fired an aggregated exception.")
                Dim aggException As AggregateException = CType(ex, AggregateException)
                For Each innerExc In aggException.InnerExceptions
                    If TypeOf innerExc Is TaskCanceledException Then
                        My.LogManager.Local.Debug("Unable to compute mean: {0}", CType(innerExc, TaskCanceledException).Message)
                    Else
                        My.LogManager.Local.Debug("Exception: " + innerExc.GetType().Name)
                    End If
                Next
            End If
        End Try

    End Sub

    ''' <summary>
    ''' A drop is reported only when internet is unreachable now. For example, flags Net=True and
    ''' Internet=True with fresh readings Net=False and Internet=True enter the first branch but
    ''' skip the inner block, so no message is sent and only the stored flags change.
    ''' </summary>
    Private Shared Sub RefreshNetworkAndInternetAvailable()
        Try

            Dim isNetworkAvailableNow As Boolean? = IsNetworkAvailable()
            Dim isInternetAvailableNow As Boolean? = Instance.CheckForInternetConnection(InternetConnectionCheckOptions.Everything)


            If (_isNetworkAvailable AndAlso Not isNetworkAvailableNow) OrElse (_isInternetAvailable AndAlso Not isInternetAvailableNow) Then
                If Not isInternetAvailableNow Then
                    _lostConnectionDate = Date.UtcNow
                    _wasConnectionLost = True

                    ' There is no Nothing check on CurrentInstance here. Any exception skips the
                    ' assignments at the end of the Try, so the stored flags keep their old values
                    ' and the same transition is seen again on the next event.
                    AddinModule.CurrentInstance.SendMessage(AddinModuleMessages.InternetConnectionTurnedOff, IntPtr.Zero, IntPtr.Zero)

                    createLogEntry(LogEntryType.Info, $"Internet Connection lost at {_lostConnectionDate.ToString("s")}", "", Nothing, "", "")
                End If

            End If

            ' A regained connection posts TurnedOn but leaves _wasConnectionLost set, so
            ' IsSyncRequired can still measure the outage.
            If (Not _isNetworkAvailable AndAlso isNetworkAvailableNow) OrElse (Not _isInternetAvailable AndAlso isInternetAvailableNow) Then
                _isNetworkAvailable = isNetworkAvailableNow
                _isInternetAvailable = isInternetAvailableNow
                If isInternetAvailableNow Then
                    AddinModule.CurrentInstance.SendMessage(AddinModuleMessages.InternetConnectionTurnedOn, IntPtr.Zero, IntPtr.Zero)
                    createLogEntry(LogEntryType.Info, $"Internet Connection gained at {DateTime.UtcNow.ToString("s")}", "", Nothing, "", "")
                End If

            End If
            ' Stored on every successful pass, including when neither branch ran, so the next
            ' event compares against the latest readings.
            _isNetworkAvailable = isNetworkAvailableNow
            _isInternetAvailable = isInternetAvailableNow

        Catch ex As System.Exception
            My.LogManager.Local.Error(ex, Reflection.MethodBase.GetCurrentMethod.Name)
        End Try
    End Sub

    ''' <summary>
    ''' True only when Windows reports a network and at least one interface is up, is neither tunnel
    ''' nor loopback, and has both sent and received IPv4 bytes since it started.
    ''' </summary>
    Private Shared ReadOnly Property IsNetworkAvailable() As Boolean
        Get
            If Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable Then

                For Each ni As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()

                    If ni.OperationalStatus = OperationalStatus.Up _
                AndAlso ((ni.NetworkInterfaceType <> NetworkInterfaceType.Tunnel) _
                And (ni.NetworkInterfaceType <> NetworkInterfaceType.Loopback)) Then

                        Dim ipv4Statistics As IPv4InterfaceStatistics = ni.GetIPv4Statistics
                        If ipv4Statistics.BytesReceived > 0 And ipv4Statistics.BytesSent > 0 Then

                            Return True

                        End If

                    End If

                Next

            End If

            Return False
        End Get
    End Property

    Public Shared ReadOnly Property WasConnectionLost As Boolean
        Get
            Return _wasConnectionLost
        End Get
    End Property

    'Returns True if a re-sync is required
    Public Shared ReadOnly Property IsSyncRequired() As Boolean
        Get
            If WasConnectionLost Then
                _wasConnectionLost = False
                Dim ts As TimeSpan = DateTime.UtcNow - _lostConnectionDate
                createLogEntry(LogEntryType.Info, $"User lost connection for {ts}", "", Nothing, "", "")

                ' Strictly greater, so an outage exactly equal to MinOfflinePeriod minutes does
                ' not require a sync.
                If ts.TotalMinutes > Settings.MinOfflinePeriod Then
                    createLogEntry(LogEntryType.Warning, $"The internet connection was terminated for {ts.TotalMinutes} minutes. The syncing is required.", "", Nothing, "", "")
                    Return True
                Else
                    createLogEntry(LogEntryType.Warning, $"The internet connection was terminated for {ts.TotalMinutes} minutes. The syncing is NOT required.", "", Nothing, "", "")
                    Return False

                End If

            Else
                Return False
            End If
        End Get
    End Property

    'Returns True if a re-sync is required
    Public Shared ReadOnly Property IsOfflineSyncRequired() As Boolean
        Get
            createLogEntry(LogEntryType.Warning, $"The connection to the Exchange server was lost at {_lostConnectionDate.ToLongTimeString()} .", "", Nothing, "", "")


            Dim ts As TimeSpan = DateTime.UtcNow - OfflineStateDate
            If ts.TotalMinutes > Settings.MinOfflinePeriod Then
                createLogEntry(LogEntryType.Warning, $"The Exchange connection was terminated for {ts.TotalMinutes} minutes. The syncing is required.", "", Nothing, "", "")
                Return True
            Else
                createLogEntry(LogEntryType.Warning, $"The Exchange connection was terminated for {ts.TotalMinutes} minutes. The syncing is NOT required.", "", Nothing, "", "")
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Lets callers overwrite the time that IsSyncRequired measures from.
    ''' </summary>
    Public Shared Property LostConectionDate As DateTime
        Get
            Return InternetConnectionWatcher._lostConnectionDate
        End Get
        Set
            InternetConnectionWatcher._lostConnectionDate = Value
        End Set
    End Property

    Public Shared Property OfflineStateDate As DateTime
        Get
            Return InternetConnectionWatcher._offlineStateDate
        End Get
        Set
            InternetConnectionWatcher._offlineStateDate = Value
        End Set
    End Property

    Public Shared ReadOnly Property IsInternetAvailable As Boolean?
        Get
            Return _isInternetAvailable
        End Get
    End Property

    Public Shared ReadOnly Property Instance As InternetConnectionWatcher
        Get
            Return _lazy.Value
        End Get
    End Property

    ''' <summary>
    ''' Assigned only in the constructor; CheckForInternetConnection updates its members in place
    ''' under _lock.
    ''' </summary>
    Public Property Results As InternetConnectionResults
        Get
            Return _internetConnectionResults
        End Get
        Private Set(value As InternetConnectionResults)
            _internetConnectionResults = value
        End Set
    End Property

    ''' <summary>
    ''' Set to the time of each successful endpoint check; until then it holds the time the type was
    ''' first used.
    ''' </summary>
    Public Shared Property InternetConnectionEstablished As DateTime
        Get
            Return _InternetConnectionEstablished
        End Get
        Set(value As DateTime)
            _InternetConnectionEstablished = value
        End Set
    End Property

    Private _internetConnectionResults As InternetConnectionResults
    ''' <summary>
    ''' Serializes CheckForInternetConnection so the startup check and refresh tasks on the thread
    ''' pool do not update Results at the same time.
    ''' </summary>
    Private ReadOnly _lock As Object = New Object()
    Private Shared _wasConnectionLost As Boolean = False
    Private _client As WebClient = Nothing
    Private _log As NLog.Logger = Nothing
    ''' <summary>
    ''' Lazy with only a factory defaults to thread-safe creation, so concurrent first reads of
    ''' Instance still build one watcher.
    ''' </summary>
    Private Shared _lazy As Lazy(Of InternetConnectionWatcher) = New Lazy(Of InternetConnectionWatcher)(Function() New InternetConnectionWatcher())
    Private Shared _InternetConnectionEstablished As DateTime = DateTime.UtcNow()

    ''' <summary>
    ''' The request goes to CheckEndPointAsync, and url appears only in the log messages. The call
    ''' runs on the thread pool and is blocked on with Result; a failure surfaces as an exception
    ''' caught below and yields False.
    ''' </summary>
    Public Function CanConnectToUrl(ByVal url As String) As Boolean


        Dim canConnect As Boolean = False

        If _client IsNot Nothing Then

            Dim sw As Stopwatch = New Stopwatch()
            sw.Start()

            Try
                Dim response As Response = Task.Run(Async Function() As Task(Of Response)
                                                        Return Await AddinModule.ZenbetraWebClient.CheckEndPointAsync(Nothing)
                                                    End Function).Result
                sw.Stop()

                If response.IsSuccessful Then
                    canConnect = True
                    InternetConnectionEstablished = DateTime.UtcNow()
                    _log.Info("Successfuly pinged the dashboard at {0}, elapsed time: {1} ms", url, sw.ElapsedMilliseconds)
                Else
                    _log.Error("Failed to ping the dashboard at {0}, elapsed time: {1} ms", url, sw.ElapsedMilliseconds)
                End If
            Catch ex As System.Exception
                sw.Stop()
                _log.Error(ex, Reflection.MethodBase.GetCurrentMethod.Name & "OpenRead failed to {0} Elapsed:{1}ms", url, sw.ElapsedMilliseconds)
            End Try

        Else
            _log.Info(Reflection.MethodBase.GetCurrentMethod.Name & "WebClient null, unable to check website {0}", url)
        End If

        Return canConnect

    End Function


    ''' <summary>
    ''' An address that IPAddress.Parse rejects throws inside the Try and returns False. The 5 ms
    ''' timeout means a slow but working host also returns False.
    ''' </summary>
    Public Function CanPingIp(ByVal address As String) As Boolean

        Dim canConnect As Boolean = False
        Dim ping = New System.Net.NetworkInformation.Ping()

        Try
            Using ping
                Dim reply As PingReply = ping.Send(IPAddress.Parse(address), 5)
                If reply IsNot Nothing Then
                    If reply.Status = IPStatus.Success Then
                        canConnect = True
                        _log.Info("CanPingIp - Ping success to {0} RTT:{1}ms", address, reply.RoundtripTime)
                    Else
                        _log.Info("CanPingIp - Ping non-success to {0} Status:{1}", address, reply.Status)
                    End If
                End If
            End Using
        Catch ex As System.Exception
            _log.Info("CanPingIp", ex, "Ping exception to {0}", address)
        End Try

        Return canConnect

    End Function

    ''' <summary>
    ''' Results.DateTimes.ZenbetraAPI records when the attempt started, not when it succeeded.
    ''' </summary>
    Public Function CheckForInternetConnection(Optional ByVal options As InternetConnectionCheckOptions = InternetConnectionCheckOptions.Everything) As Boolean

        Try

            SyncLock (_lock)

                Dim sw As Stopwatch = New Stopwatch()
                sw.Start()

                ' Only the ZenbetraAPI flag triggers a request. Any other part of Results
                ' keeps its last recorded value.
                If options.HasFlag(InternetConnectionCheckOptions.ZenbetraAPI) Then
                    Results.DateTimes.ZenbetraAPI = DateTime.UtcNow
                    Results.WebZenbetra = CanConnectToUrl(CR_Domain)
                End If

                sw.Stop()
                If _log IsNot Nothing Then
                    _log.Info(System.Reflection.MethodBase.GetCurrentMethod.Name, "Total elapsed time for all checks: {0} ms", sw.ElapsedMilliseconds)
                End If

            End SyncLock

        Catch ex As System.Exception
            _log.Info("CheckForInternetConnection", ex, "Error trying to Check For Internet Connection")
        End Try

        ' Evaluated outside the lock and even after an exception, so the answer can come from
        ' values stored by earlier checks.
        Return Results.IsAnySiteReachable(options)

    End Function

    Public Overrides Function ToString() As String

        Dim stringBuilder As StringBuilder = New StringBuilder()

        stringBuilder.AppendLine("************************************* internet connection watcher ****************************************")
        stringBuilder.AppendLine()
        ' The ZenbetraAPI time is set from UtcNow, so the literal Z suffix in the format is
        ' correct.
        stringBuilder.AppendFormat("          Zenbetra API         : {0}, at {1}", Me.Results.ZenbetraAPI, Me.Results.DateTimes.ZenbetraAPI.ToString("yyyy-MM-ddTHH:mm:ssZ"))
        stringBuilder.AppendLine()
        stringBuilder.AppendLine("*************************************************************************************************************")

        Return stringBuilder.ToString()
    End Function


    ''' <summary>
    ''' Only the WebClient is released. The singleton stays in _lazy and the shared event handlers
    ''' stay attached, so refreshes after this report the endpoint as unreachable.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        If Me._client IsNot Nothing Then
            Me._client.Dispose()
            Me._client = Nothing
        End If

    End Sub

End Class
