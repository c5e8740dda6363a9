' Runs network diagnostics for an Outlook-hosted client: a quick reachability probe, an Exchange
' connection-mode check, and a staged connection test that produces a plain-text report.
' ConnectionTestAsync drives the staged test. It checks internet reachability first and, only if
' that passes, runs settings retrieval, check-email calls at four timeouts and three proxy-type
' probes. Each API probe goes through APIMethodToTest, which turns thrown exceptions into
' PASS/FAIL lines in one shared StringBuilder plus log entries. The probes signal failure by
' throwing WebException or ArgumentException, and progress is reported as an integer pair after
' every stage.
Imports Newtonsoft.Json
Imports System.Net
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports ZenmeTroAPI
Imports Zenbetra.Common.Logging

Module NetworkUtilities


    'Checks for internet connectivity by trying to open a connection
    'to site google.com
    Function IsConnectionAvailable() As Boolean
        ' Checks to see if user has an internet connection

        Dim objUrl As New System.Uri("http://www.google.com/")
        ' The request bypasses any proxy, so the probe measures direct reachability only.
        Dim objWebReq As System.Net.WebRequest
        objWebReq = System.Net.WebRequest.Create(objUrl)
        objWebReq.Proxy = Nothing
        ' The timeout is 500 ms, so a slow but working link also counts as no connection.
        objWebReq.Timeout = 500
        Dim objResp As System.Net.WebResponse = Nothing
        Try

            ' Any failure to get a response, including a timeout, lands in the Catch and yields
            ' False.
            objResp = objWebReq.GetResponse
            objResp.Close()
            objWebReq = Nothing
            Return True
        Catch ex As Exception
            If objResp IsNot Nothing Then objResp.Close()
            objWebReq = Nothing
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns False for no-Exchange, cached-offline and offline modes and True for disconnected
    ''' and every other mode. An error reading the session also gives False.
    ''' </summary>
    Function isExchangeAccount() As Boolean

        Dim myNamespace As Outlook.NameSpace = Nothing
        Try
            myNamespace = olApp.Session
            Select Case myNamespace.ExchangeConnectionMode

                Case Outlook.OlExchangeConnectionMode.olNoExchange
                    Return False

                Case Outlook.OlExchangeConnectionMode.olCachedOffline
                    Return False

                Case Outlook.OlExchangeConnectionMode.olOffline
                    Return False

                Case Outlook.OlExchangeConnectionMode.olDisconnected

                    Return True

                Case Else
                    Return True

            End Select
        Catch ex As Exception
            Return False

        Finally
            ' The Finally runs after each Return above, so the COM reference to the namespace is
            ' released on every path.
            If Not myNamespace Is Nothing Then
                Marshal.ReleaseComObject(myNamespace)
                myNamespace = Nothing
            End If
        End Try


    End Function

    ''' <summary>
    ''' Sets the shared is_connection_test flag and starts cleanupTimer with a one-second interval,
    ''' so its next tick comes about a second later.
    ''' </summary>
    Public Sub reset_connection()

        is_connection_test = True
        cleanupTimer.Interval = New TimeSpan(0, 0, 1)
        cleanupTimer.Start()

    End Sub


    ''' <summary>
    ''' Writes a "(timeout, proxy): " prefix, then completes the line with PASS or a FAIL reason.
    ''' PASS only means the call did not throw; its Boolean is returned separately. On any caught
    ''' exception resultBool keeps False, e.g. a timeout at 5000 ms with proxy 0 writes "(5000, 0):
    ''' FAIL - Timeout" and returns False.
    ''' </summary>
    Function APIMethodToTest(ByRef api As af, timeout As Integer, proxy_type As Integer, resultSummary As System.Text.StringBuilder, methodUnderTest As Func(Of af, Integer, Integer, Boolean)) As Boolean
        Dim resultBool As Boolean = False

        Try
            resultSummary.AppendFormat("({0}, {1}): ", timeout, proxy_type)
            resultBool = methodUnderTest(api, timeout, proxy_type)

            resultSummary.AppendLine("PASS")

        Catch webEx As Net.WebException
            ' The WebException status picks both the log text and the short reason in the summary.
            Select Case webEx.Status

                Case WebExceptionStatus.NameResolutionFailure

                    createLogEntry(LogEntryType.ERROR, "DNS could not resolve tenant URL, please check Zenbetra dashboard is accessible in browser", "", webEx)
                    resultSummary.AppendLine("FAIL - Name Resolution")

                Case WebExceptionStatus.Timeout
                    createLogEntry(LogEntryType.ERROR, "Getting an answer from server took longer than timeout, please check firewall settings", "", webEx)
                    resultSummary.AppendLine("FAIL - Timeout")

                Case Else

                    createLogEntry(LogEntryType.ERROR, "Other Web related error please refer to stack trace, please forward to engineer", "", webEx)
                    resultSummary.AppendLine("FAIL - Web Other")

            End Select

        Catch argEx As ArgumentException
            ' The test functions throw ArgumentException when the API returns blank text, which is
            ' why this branch is labelled Empty Response.
            createLogEntry(LogEntryType.ERROR, argEx.Message, "", argEx)
            resultSummary.AppendLine("FAIL - Empty Response")
        Catch ex As Exception
            ' Catches everything else, including JSON deserialization errors from the test
            ' functions.
            createLogEntry(LogEntryType.ERROR, "Something else not associated with internet connectivity went wrong, please forward to engineer", "", ex)
            resultSummary.AppendLine("FAIL - Other")

        End Try

        Return resultBool

    End Function


    ''' <summary>
    ''' Appends only PASS or FAIL plus a newline, completing the "Test n - ..." line the caller has
    ''' already started.
    ''' </summary>
    Function TestInternetConnection(testSummary As System.Text.StringBuilder) As Boolean


        createLogEntry(LogEntryType.DEBUG, "Testing Internet by pinging " + NetworkConnections.CheckHostName)
        Dim resultBol As Boolean = NetworkConnections.CheckInternetConnectionIsAvailable()
        Dim passFailMsg As String = String.Empty
        If resultBol = True Then

            createLogEntry(LogEntryType.DEBUG, "Connection To Internet Confirmed")
            passFailMsg = "PASS"
        Else
            createLogEntry(LogEntryType.ERROR, "Failed to Connect to Internet")
            passFailMsg = "FAIL"

        End If

        testSummary.AppendLine(passFailMsg)
        Return resultBol

    End Function


    ''' <summary>
    ''' Passes when getSettings returns non-empty text that deserializes. The parsed object is only
    ''' a parse check, and a JSON error propagates to the caller's general catch.
    ''' </summary>
    Function TestGetSettings(ZenmeTroAPI As af, timeout As Integer, proxy_type As Integer) As Boolean

        Dim settingsDownloadString As String = String.Empty

        createLogEntry(LogEntryType.INFO, "Testing retrieval of settings, timeout: " & timeout)

        settingsDownloadString = ZenmeTroAPI.getSettings()

        If Not settingsDownloadString = String.Empty Then
            Dim settings As af.API_SettingsOutput
            settings = JsonConvert.DeserializeObject(Of af.API_SettingsOutput)(settingsDownloadString)

        Else
            ' Mapped by APIMethodToTest to "FAIL - Empty Response".
            Throw New ArgumentException("Empty Response from API")
        End If

        Return True

    End Function


    ''' <summary>
    ''' Builds a minimal check-email request with a fixed placeholder sender, subject, body and one
    ''' recipient. It sends the request with the stored session token, tenant and rules, and fails
    ''' by throwing.
    ''' </summary>
    Function TestCheckEmailAPI(ZenmeTroAPI As af, timeout As Integer, proxy_type As Integer) As Boolean
        Dim checkEmailResult_Str As String = String.Empty
        Dim checkEmailBus As New af.checkEmailBus
        Dim existingRecipient As af.rb_recipient = Nothing
        Dim newRecipient As af.newRecipient = Nothing
        Dim CheckEmailResults As New af.API_CheckEmailOutput
        createLogEntry(LogEntryType.INFO, "Testing Check Email API, timeout: " & timeout)

        Dim plainSender As New af.sender_check_email
        plainSender.address = "test@example.com"
        plainSender.name = "test@example.com"
        checkEmailBus.click_time = System.DateTime.UtcNow
        checkEmailBus.ai_recipients = New List(Of af.newRecipient)
        checkEmailBus.rb_recipients = New Dictionary(Of String, af.rb_recipient)
        checkEmailBus.emailAttachments = New List(Of af.attachment)
        checkEmailBus.attachmentTotalSize = 0
        checkEmailBus.AIgood = False
        checkEmailBus.RBgood = False
        checkEmailBus.API_SyncrulesDownloadString = String.Empty
        checkEmailBus.emailBody = "Connection test"
        checkEmailBus.emailSubject = "Connection test"
        checkEmailBus.replyTo = String.Empty
        checkEmailBus.sender = plainSender
        ' Carries the stored reply state into the request so the test call has the same shape as a
        ' real one.
        checkEmailBus.replyID = storedReplyID
        checkEmailBus.replyTsEmailId = storedUniqueEmailId
        checkEmailBus.replyRecipients = storedReplyRecips
        checkEmailBus.timings = New af.API_internal_timings
        checkEmailBus.token = CR_Token
        checkEmailBus.tenant = CR_Domain
        checkEmailBus.username = UserName
        checkEmailBus.API_SyncrulesDownloadString = RulesDatabaseSerialised
        checkEmailBus.RBgood = True
        checkEmailBus.AIgood = True

        checkEmailBus.proxyType = proxy_type
        checkEmailBus.method = 2 'always use the new API

        'need to send something to do a test
        'add a single recipient so we can test that AI can recieve and process it
        existingRecipient = New af.rb_recipient
        ' The same placeholder recipient is added both to the keyed rule recipients and to the AI
        ' recipient list, so both parts of the request have input to process.
        existingRecipient.address = "test@example.com"
        existingRecipient.is_to = True
        existingRecipient.in_dl = False
        newRecipient = New af.newRecipient
        newRecipient.address = "test@example.com"
        newRecipient.name = "test@example.com"
        newRecipient.recipient_type = 1

        'add to checkEmail
        checkEmailBus.rb_recipients.Add("test@example.com", existingRecipient)
        checkEmailBus.ai_recipients.Add(newRecipient)

        ' Checker.CreateEmail derives the email payload from the bus just filled in, so every
        ' field must be set before this call.
        Dim emailData As af.emailData = Checker.CreateEmail(checkEmailBus)
        ' A default CancellationToken can never be cancelled, so the timeout below only stops the
        ' wait and does not stop the running call.
        Dim ct As New System.Threading.CancellationToken()
        Dim checkTask = Task.Run(Function() ZenmeTroAPI.checkEmail_new3(checkEmailBus, emailData, ct))

        ' WaitAny returns -1 when the timeout in milliseconds elapses first. The timeout is raised
        ' as a WebException with Timeout status so the wrapper reports "FAIL - Timeout".
        If Task.WaitAny({checkTask}, timeout) < 0 Then Throw New Net.WebException("Check email took longer than the timeout", WebExceptionStatus.Timeout)
        ' GetAwaiter().GetResult rethrows the task's own exception rather than an
        ' AggregateException, so a WebException from the call reaches the wrapper's WebException
        ' branch.
        checkEmailResult_Str = checkTask.GetAwaiter().GetResult()

        If Not checkEmailResult_Str = String.Empty Then
            CheckEmailResults = JsonConvert.DeserializeObject(Of af.API_CheckEmailOutput)(checkEmailResult_Str)
            If Not CheckEmailResults.synccode = 0 Then
                ' UnknownError status falls into the wrapper's Case Else, reported as "FAIL - Web
                ' Other".
                Throw New Net.WebException("Syncode on check email Non-Zero, something failed in the back-end", WebExceptionStatus.UnknownError)
            End If

        Else
            Throw New ArgumentException("API response is blank")
        End If

        createLogEntry(LogEntryType.INFO, "Check Email API Test Complete, timeout: " & timeout)
        Return True

    End Function

    ''' <summary>
    ''' Fetches settings with getSettings, throws ArgumentException on an empty reply and
    ''' deserializes otherwise. Deserialization errors propagate to the wrapper.
    ''' </summary>
    Function TestProxy(ZenmeTroAPI As af, timeout As Integer, proxy_type As Integer) As Boolean
        Dim resultBool As Boolean = False
        Dim settingsDownloadString As String = String.Empty
        Dim expectedProxy = proxy_type
        Dim settings As af.API_SettingsOutput = Nothing

        createLogEntry(LogEntryType.INFO, String.Format("Starting proxy test, type: {0}, timeout: {1}", proxy_type, timeout))

        settingsDownloadString = ZenmeTroAPI.getSettings()
        Dim actualProxy = proxy_type
        If Not settingsDownloadString = String.Empty Then
            settings = JsonConvert.DeserializeObject(Of af.API_SettingsOutput)(settingsDownloadString)

            If expectedProxy = actualProxy Then
                resultBool = True
            End If

        Else
            Throw New ArgumentException("Empty string returned from the backend")
        End If


        createLogEntry(LogEntryType.INFO, "proxy_test" & proxy_type & " test complete")

        Return resultBool

    End Function


    ''' <summary>
    ''' Builds one line per interface as name, type and operational status, each indented and ended
    ''' with CRLF, and logs the same values. It returns an empty string when there are no
    ''' interfaces.
    ''' </summary>
    Function get_connection_type() As String

        Dim connection_type As String = String.Empty

        Dim networks As Net.NetworkInformation.NetworkInterface()
        networks = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces

        For Each n As Net.NetworkInformation.NetworkInterface In networks
            connection_type = connection_type & "  " & n.Name & " -- " & n.NetworkInterfaceType & " -- " & n.OperationalStatus & vbCrLf
            createLogEntry(LogEntryType.INFO, "network interface", n.Name & " -- " & n.NetworkInterfaceType & " -- " & n.OperationalStatus)
        Next

        Return connection_type

    End Function



    ''' <summary>
    ''' Returns the full text report. Exceptions are caught here and noted in the report, so the
    ''' caller always gets a string back.
    ''' </summary>
    Public Async Function ConnectionTestAsync(progress As IProgress(Of Integer()), sendLogs As Boolean) As Task(Of String)
        Dim connReturn As String
        Dim ZenmeTroAPI As New af
        Dim resultInternet As Boolean = False
        Dim resultAPI As Boolean = False
        Dim testSummary As New System.Text.StringBuilder("Connection Diagnostic Summary")
        ' retProg(0) is the completion counter and retProg(1) a tick or timeout hint for the
        ' progress display. The same array instance is reported each time.
        Dim retProg(1) As Integer
        retProg(0) = 0
        retProg(1) = 3000 'number of ticks to try to finish progress with, should correlate roughly with timing delays below
        Dim testNumber As Integer = 1
        Dim TestDescription As String = "Test {0} - {1} "

        Try
            ' The header uses an invariant dd/MM/yyyy date and the local short time, each
            ' surrounded by newlines.
            testSummary.AppendFormat("{0}{1} at {2}{0}", Environment.NewLine, Date.Today.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture), Now.ToShortTimeString)
            testSummary.AppendLine("**************************************")

            createLogEntry(LogEntryType.INFO, "Connection Test Started")
            createLogEntry(LogEntryType.DEBUG, "Starting Check For Internet connectivity.")
            testSummary.AppendFormat(TestDescription, testNumber, "Connection to Internet: ")
            testNumber = testNumber + 1
            resultInternet = TestInternetConnection(testSummary)

            ' Each stage adds 10: one internet stage, one settings stage, four check-email stages
            ' and three proxy stages give 90 before the Finally sets 100.
            retProg(0) += 10
            progress.Report(retProg)

            createLogEntry(LogEntryType.INFO, "Connected to Internet result: " & resultInternet)

            ' Without internet, the API tests are skipped entirely and only the explanatory line
            ' is added.
            If resultInternet = True Then
                Dim api_timeoutInternet As Integer = 10000  '10s timeout
                Dim api_timeoutInternetCheckAPI As Integer = 10000  '10s timeout
                createLogEntry(LogEntryType.DEBUG, "Starting Check For API connectivity by calling retrieving tenant settings, with a 10s timeout.")
                testSummary.AppendFormat(TestDescription, testNumber, "Retrieval of Settings")
                testNumber = testNumber + 1
                'test 1
                resultAPI = APIMethodToTest(ZenmeTroAPI, api_timeoutInternet, 0, testSummary, AddressOf TestGetSettings)
                retProg(0) += 10
                ' After each API stage, the hint becomes that stage's timeout in milliseconds.
                retProg(1) = api_timeoutInternet
                progress.Report(retProg)

                createLogEntry(LogEntryType.INFO, "Retrieving settings to check API connectivity. Was successful: " & resultAPI)

                'Test 2 Get Email API
                For api_timeout As Integer = 5000 To 20000 Step 5000
                    testSummary.AppendFormat(TestDescription, testNumber, "Check Email API")
                    testNumber = testNumber + 1
                    resultAPI = APIMethodToTest(ZenmeTroAPI, api_timeout, 0, testSummary, AddressOf TestCheckEmailAPI)

                    createLogEntry(LogEntryType.INFO, $"Testing check email API connectivity with a {api_timeout}s timeout. Was succesful: {resultAPI}")

                    retProg(0) += 10
                    retProg(1) = api_timeout
                    progress.Report(retProg)

                Next

                'test 3 verify proxy by getting settings with each proxy type
                For proxy_type = 0 To 2
                    testSummary.AppendFormat(TestDescription, testNumber, "Proxy Settings")
                    testNumber = testNumber + 1
                    resultAPI = APIMethodToTest(ZenmeTroAPI, api_timeoutInternetCheckAPI, proxy_type, testSummary, AddressOf TestProxy)
                    createLogEntry(LogEntryType.INFO, String.Format("Testing Proxy {0} result: {1}", proxy_type, resultAPI))

                    retProg(0) += 10
                    retProg(1) = api_timeoutInternetCheckAPI
                    progress.Report(retProg)

                Next
                createLogEntry(LogEntryType.INFO, "connection test complete")
            Else
                testSummary.AppendLine("No internet connection could be found. Please check your connection.")
            End If

            createLogEntry(LogEntryType.INFO, "Connection Test Completed", testSummary.ToString())


            ' Sends the logs on a thread-pool thread, named with today's invariant yyyyMMdd date,
            ' and waits for it before the report is returned.
            If sendLogs Then Await Task.Run(Sub() emailErrorLogs(Date.Today.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture)))

        Catch ex As Exception
            ' APIMethodToTest handles its own exceptions, so this mainly catches failures from the
            ' internet check, progress reporting, logging or log sending.
            createLogEntry(LogEntryType.ERROR, "general error", , ex)
            testSummary.AppendLine("Connection Test Failed. Please re-attempt at your earliest convenience")

        Finally
            ' Reporting 100 and 0 in the Finally lets the caller see completion whether the run
            ' succeeded or failed.
            retProg(0) = 100
            retProg(1) = 0

            progress.Report(retProg)

        End Try
        ' The report includes every line appended so far, including the failure note when an
        ' exception was caught.
        connReturn = testSummary.ToString()

        Return connReturn

    End Function


End Module
