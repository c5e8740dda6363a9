' CheckEmail validates the bus input and, when the Guardian, RuleBuilder or Enforcer setting is
' on, builds a JSON payload, sends it with requestCheck and returns the raw response string. The
' payload is built by parsing the email, scanning the subject and, if rule data came with the
' input, checking the synced rules. Each step is a lambda that shares the method's local variables
' and is run and timed through spCheck.Time, so the steps must run in the order shown: later
' lambdas read what earlier ones wrote. checkEmail_new3 first turns filters_str into a filters
' dictionary and then calls CheckEmail.
Imports System.Net
Imports System.Threading
Imports Newtonsoft.Json
Imports Zenbetra.API.Model.ApiExternal.CheckEmail
Imports Zenbetra.API.Model.ApiExternal.Events
Imports Zenbetra.Common.Extensions
Imports Zenbetra.Outlook.Objects.Security
Imports Zenbetra.Common.Logging
Imports Zenbetra.Outlook.Objects
Imports System.Threading.Tasks
Imports Zenbetra.API.Model.ApiExternal
Imports Zenbetra.API.Model.ApiExternal.Analytics
Imports ElveNix.Extensions
Imports ElveNix.IO
Imports System.Text.RegularExpressions
Imports System.Text
Imports Zenbetra.Outlook.Filters
Imports ThreadTask = System.Threading.Tasks.Task

Partial Module ZenmeTroAPI

    Partial Public Class af

        ' Maximum lifetime for the Email Status Polling queue items.
        Private Const EMAIL_STATUS_POLLER_ITEM_LIFETIME_MS As Integer = 120000
        ''' <summary>
        ''' Copied into data.Version on every CheckEmail call; nothing in this class assigns it.
        ''' </summary>
        Public version As String
        ''' <summary>
        ''' Regex pattern for a reply header line of the form "On ... &lt;address&gt; wrote:".
        ''' </summary>
        Const oldBodySplitMobile As String = "On.*<.+> wrote:"


        ''' <summary>
        ''' Throws ArgumentException for a blank username, token or tenant, or for missing
        ''' ai_recipients when a feature flag is on. The email argument may be Nothing; when it is
        ''' given, it receives the regex filter results.
        ''' </summary>
        Public Function CheckEmail(
            checkEmailInput As checkEmailBus,
            ByRef email As emailData
        ) As String
            ' The step lambdas below capture these locals, so a value written by one step
            ' (initialEmail, API_Rulesinput, emailBodyOutput, input_main, data) is what the next
            ' step reads.
            Dim initialEmail As New ParsedEmail()
            Dim parsedEmail As New Email()
            Dim spCheck As New Stopwatch()
            Dim API_Rulesinput As New API_RuleSyncOutputUser()
            Dim emailBodyOutput As New emailBodyData()
            Dim recipientBlocked As Boolean = False
            Dim email_type As String = String.Empty
            Dim API_body As String = String.Empty
            Dim attachmentData As String = String.Empty
            Dim exhaustiveTessList As New List(Of extensionTrack)

            Dim timings As New System.Text.StringBuilder

            ' The lowercased username is what goes to the server, so "Bob" and "bob" are sent the
            ' same way.
            Dim lower_username As String = LCase(checkEmailInput.username)
            Dim postData As String = String.Empty
            Dim outdata As String = String.Empty
            Dim input_main As New API_CheckEmailInput_JSON
            Dim data As New CheckEmailInput
            Dim newcheckEmailOutput As New API_CheckEmailOutput()

            If String.IsNullOrWhiteSpace(checkEmailInput.username) Then Throw New ArgumentException($"Error in CheckEmail: username cannot be blank.", NameOf(checkEmailInput.username))
            If String.IsNullOrWhiteSpace(checkEmailInput.token) Then Throw New ArgumentException($"Error in CheckEmail: token cannot be blank.", NameOf(checkEmailInput.token))
            If String.IsNullOrWhiteSpace(checkEmailInput.tenant) Then Throw New ArgumentException($"Error in CheckEmail: tenant cannot be blank.", NameOf(checkEmailInput.tenant))
            ' ai_recipients is later copied into input_main.recipients whenever any feature flag
            ' is on, so it is required in exactly those cases.
            If (Settings.HasGuardian Or Settings.HasRuleBuilder Or Settings.hasEnforcer) AndAlso checkEmailInput.ai_recipients Is Nothing Then Throw New ArgumentException($"Error in check_email: ai_recipients can't be nothing if HasGuardian, HasRuleBuilder or HasEnforcer is true.", NameOf(checkEmailInput.ai_recipients))
            ' Later steps assign fields of timings directly, so a Nothing value is replaced with a
            ' new instance first.
            checkEmailInput.timings = If(checkEmailInput.timings, New API_internal_timings)

            ' The timed steps of the check, each run by spCheck.Time.
            Dim syncData As New SyncData With {.Extractors = Settings.Extractors, .Options = Settings.AttachmentOptions, .LowercaseRegex = Settings.LowercaseRegexMatches, .SashimiHost = Settings.SashimiHost}
            ' If parsing fails, a placeholder ParsedEmail is built so the rest of the check can
            ' still run. Its attachments carry FoundationCode.error, and its ReturnedRegexFilters
            ' is an empty dictionary so the copy loop below has nothing to add. SubjectWords stays
            ' Nothing, which is why setEmailSubject checks it.
            Dim setEmailData As Action = Sub()
                                             Try
                                                 initialEmail = New ElveNix.EmailParser(syncData).Parse(parsedEmail)
                                             Catch ex As Exception
                                                 createLogEntry(LogEntryType.ERROR_MSG, "Exception on Foundation Email Scanning in the Add-in", "", ex, "", "")
                                                 initialEmail = New ParsedEmail With {
                                                     .Attachments = GenerateDataOnUnexpectedFoundationEvent(checkEmailInput.emailAttachments, FoundationCode.error),
                                                     .ParsedPlainTextBody = GenerateBodyDataOnUnexpectedFoundationEvent(),
                                                     .ReturnedRegexFilters = New Dictionary(Of String, IList(Of String))}
                                             End Try
                                         End Sub
            Dim setEmailSubject As Action = Sub()
                                                input_main.subject = checkEmailInput.emailSubject
                                                If initialEmail.SubjectWords IsNot Nothing Then input_main.subject_words = initialEmail.SubjectWords.ToList()
                                                ' The subject is scanned separately under a fresh
                                                ' Guid id.
                                                input_main.parsed_subject = ScanSubjectWithFoundation(syncData, New Subject With {.SubjectText = checkEmailInput.emailSubject, .Id = Guid.NewGuid().ToString()})
                                            End Sub
            ' When the sync string is empty, API_Rulesinput stays the default instance created
            ' above, and its synccode and rule_ids decide what happens next.
            Dim deserializeDB As Action = Sub()
                                              If Not String.IsNullOrEmpty(checkEmailInput.API_SyncrulesDownloadString) Then
                                                  API_Rulesinput = JsonConvert.DeserializeObject(Of API_RuleSyncOutputUser)(checkEmailInput.API_SyncrulesDownloadString)
                                              End If
                                          End Sub
            ' Splits the body into current and old parts; checkRules reads both, so this step must
            ' run before it.
            Dim _createEmailBodyOutput As Action = Sub() emailBodyOutput = getEmailBodyData(checkEmailInput.emailBody, checkEmailInput.emailSubject, checkEmailInput.replyTo)
            Dim checkRules As Action = Sub()
                                           Dim rulesActivated As Boolean
                                           Dim keywordList, inStrKeywordList, wildcardKeywordList As String
                                           ' Attachment names are joined with commas, for example
                                           ' "a.pdf,b.docx"; with no attachment list the result is
                                           ' an empty string.
                                           Dim attachmentNames = If(checkEmailInput.emailAttachments Is Nothing, String.Empty, String.Join(",", checkEmailInput.emailAttachments.Select(Function(a) a.name)))
                                           checkRules2(input_main, API_Rulesinput.rule_updates, rulesActivated, keywordList, inStrKeywordList, wildcardKeywordList,
                                                       input_main.email_type, checkEmailInput.recip_count, checkEmailInput.rb_recipients, input_main.has_attachment,
                                                       checkEmailInput.attachmentTotalSize, checkEmailInput.emailAttachments, exhaustiveTessList,
                                                       emailBodyOutput.current, emailBodyOutput.old, checkEmailInput.emailSubject, attachmentNames,
                                                       lower_username, checkEmailInput.has_DL, checkEmailInput.attachmentData)
                                       End Sub
            ' Serializes and compresses input_main as it stands at this moment, so every
            ' input_main assignment must happen before this step runs.
            Dim setReturnVariable As Action = Sub() data.JsonCompressed = compressStringUpload(JsonConvert.SerializeObject(input_main))
            ' postData is only logged, with the token hidden; the request at setAPICall sends data
            ' itself.
            Dim setSerialFinal As Action = Sub() postData = JsonConvert.SerializeObject(data)
            Dim setAPICall As Action = Sub() outdata = requestCheck(data)

            Dim tsEmailId As String = email?.TS_tracking_ID
            Try
                If Settings.HasGuardian Or Settings.HasRuleBuilder Or Settings.HasEnforcer Then
                    newcheckEmailOutput.synccode = 0


                    ' setEmailData parses parsedEmail, so the conversion must happen before that
                    ' step is timed.
                    parsedEmail = CheckEmailHelper.ConvertEmailInput(checkEmailInput)


                    Dim timeCheckInSF As TimeSpan = spCheck.Time(setEmailData)
                    timings.Append($"  check in foundation: {timeCheckInSF.TotalMilliseconds:F2}ms {vbCrLf}")
                    ' The attachment flag comes from the converted email, while the count and size
                    ' come from the raw bus input.
                    If parsedEmail.Attachments IsNot Nothing AndAlso parsedEmail.Attachments.Any Then
                        input_main.has_attachment = True 'Populate bool for has_attachment to be true if email has any attachments
                        input_main.num_attachments = checkEmailInput.emailAttachments.Count
                        input_main.size_attachments = checkEmailInput.attachmentTotalSize
                    End If


                    If initialEmail.Attachments IsNot Nothing Then input_main.attachments = initialEmail.Attachments
                    input_main.body = initialEmail.ParsedPlainTextBody

                    For Each regexOutput In initialEmail.ReturnedRegexFilters
                        ' Each value list is copied into a new List, so input_main does not share
                        ' lists with initialEmail.
                        input_main.regex_filters_return.Add(regexOutput.Key, New List(Of String)(regexOutput.Value))
                    Next
                    If email IsNot Nothing Then
                        ' The caller's email object gets the same dictionary instance as
                        ' input_main, not a copy.
                        email.regex_filters_return = input_main.regex_filters_return
                    End If

                    ' Foundation filter tag checks
                    timings.Append($"  AI - emailSubject: {spCheck.Time(setEmailSubject).TotalMilliseconds:F2}ms {vbCrLf}")

                    'get API rules.
                    If Settings.HasRuleBuilder Then
                        ' Also true when only API_ExchangeUserRules is set. In that case
                        ' deserializeDB leaves API_Rulesinput as the default instance.
                        If (checkEmailInput.API_SyncrulesDownloadString IsNot Nothing AndAlso checkEmailInput.API_SyncrulesDownloadString <> String.Empty) Or checkEmailInput.API_ExchangeUserRules IsNot Nothing Then
                            Dim timeToDeserialiseDB As TimeSpan = spCheck.Time(deserializeDB)
                            timings.Append($"  RB - deserialise DB: {timeToDeserialiseDB.TotalMilliseconds:F2}ms {vbCrLf}")
                            ' Records spCheck.Elapsed, not the TimeSpan that Time returned.
                            checkEmailInput.timings.rb_deserialise = setTime(spCheck.Elapsed.TotalMilliseconds)

                            'first check that there are no db errors:
                            If API_Rulesinput.synccode <> 0 Then
                                ' A nonzero synccode aborts the whole check; the exception reaches
                                ' the caller through the rethrow below.
                                Throw New Exception("Error: Rule database has wrong error code - Error code " & API_Rulesinput.synccode)

                            Else
                                ' Body splitting and rule checking run only when at least one rule
                                ' id was synced.
                                If API_Rulesinput.rule_ids IsNot Nothing AndAlso API_Rulesinput.rule_ids.Count > 0 Then

                                    'get API output
                                    timings.Append($"  RB - emailBodyOutput: {spCheck.Time(_createEmailBodyOutput).TotalMilliseconds:F2}ms {vbCrLf}")

                                    checkEmailInput.timings.split_body = setTime(spCheck.Elapsed.TotalMilliseconds)

                                    ' In VB, a string compared with = treats Nothing as equal to
                                    ' String.Empty, so a missing emailType also falls back to the
                                    ' type detected from the body.
                                    If checkEmailInput.emailType = String.Empty Then
                                        input_main.email_type = emailBodyOutput.emailType
                                    Else ' to allow for testing
                                        input_main.email_type = checkEmailInput.emailType
                                    End If

                                    ' Here we are validating the rules against the API data. Here we're adding any rules that match BODY CRITERIA to a list, to be part of the new JSON return
                                    timings.Append($"  RB - checkrules: {spCheck.Time(checkRules).TotalMilliseconds:F2}ms {vbCrLf}")
                                    ' Like rb_deserialise, this stores the stopwatch's Elapsed
                                    ' value after the rule check.
                                    checkEmailInput.timings.check_rules = setTime(spCheck.Elapsed.TotalMilliseconds)
                                    Trace.WriteLine(DateTime.Now.ToString & " -  checkEmail - finished checks")

                                End If
                            End If

                            If input_main.rules.Count > 0 Then
                                data.Username = lower_username
                            End If
                        End If
                    End If

                    'Setting the extracted data to be returned
                    If checkEmailInput.ExtractedData IsNot Nothing AndAlso checkEmailInput.ExtractedData.Count > 0 Then
                        ' Extracted data is attached only when the list is not empty; otherwise
                        ' the payload's default is left as it is.
                        input_main.outlook.ExtractedData = checkEmailInput.ExtractedData
                    End If

                    input_main.device = "outlook"

                    input_main.reply_to = parsedEmail.ReplyTo
                    input_main.sender = checkEmailInput.sender
                    input_main.sandpit_client = checkEmailInput.sandpitClient
                    input_main.click_time = checkEmailInput.click_time
                    input_main.reply_data.reply_recipients = checkEmailInput.replyRecipients
                    input_main.reply_data.stored_id = checkEmailInput.replyID
                    input_main.reply_data.reply_email_id = checkEmailInput.replyTsEmailId
                    input_main.recip_count = checkEmailInput.recip_count
                    input_main.autocomplete = checkEmailInput.autocomplete
                    input_main.check_email_method = checkEmailInput.method
                    data.Version = version
                    ' Assigned here whatever the rule outcome, so the earlier assignment inside
                    ' the rule branch has no further effect on the value sent.
                    data.Username = lower_username
                    data.ApiToken = checkEmailInput.token
                    data.CrAction = "check_email"

                    data.MachineName = checkEmailInput.machine_name
                    data.LocalTime = DateTime.Now
                    data.EmailId = parsedEmail.TsEmailId
                    data.TsTrackingId = parsedEmail.TsTrackingId

                    input_main.recipients = checkEmailInput.ai_recipients
                    ' rb_recipients must not be Nothing here. For example, with a (is_dl False,
                    ' in_dl True), b (is_dl True) and c (is_dl False, in_dl False), rb_recipients
                    ' is [a, c] and rb_dl_recips is [a].
                    input_main.rb_recipients = checkEmailInput.rb_recipients.Where(Function(x) x.Value.is_dl = False).Select(Function(x) x.Key).ToList
                    input_main.rb_dl_recips = checkEmailInput.rb_recipients.Where(Function(x) (x.Value.in_dl = True) And (x.Value.is_dl = False)).Select(Function(x) x.Key).ToList
                    input_main.is_exchange = checkEmailInput.is_exchange

                    ' req_time is UTC, while data.LocalTime above is machine-local time.
                    input_main.req_time = DateTime.UtcNow

                    Dim timeForSerialise As TimeSpan = spCheck.Time(setReturnVariable)
                    timings.Append($"  Serialize return: {timeForSerialise.TotalMilliseconds:F2}ms {vbCrLf}")
                    checkEmailInput.timings.serial_compress = setTime(timeForSerialise.TotalMilliseconds)

                    ' output data
                    Dim time_to_set_serial_final As TimeSpan = spCheck.Time(setSerialFinal)
                    timings.Append($"  Serialize return: {time_to_set_serial_final.TotalMilliseconds:F2}ms {vbCrLf}")
                    checkEmailInput.timings.serial_final = setTime(time_to_set_serial_final.TotalMilliseconds)
                    createLogEntry(LogEntryType.Debug, " -  checkEmail - API time", Helper.HideApiToken(postData), Nothing, "", "")


                    ' Stamped just before the request, so it marks when the call started.
                    Checker.TimeOfAPICall = DateTime.UtcNow
                    timings.Append($"  API call: {spCheck.Time(setAPICall).TotalMilliseconds:F2}ms {vbCrLf}")

                    createLogEntry(LogEntryType.Debug, "  checkEmail - API time: " & vbCrLf & timings.ToString, "", Nothing, "", "")
                    createLogEntry(LogEntryType.Trace, "Check Email Timings", JsonConvert.SerializeObject(checkEmailInput.timings, Formatting.None), Nothing, "", "")
                    createLogEntry(LogEntryType.Debug, " -  checkEmail - API return: ", outdata, Nothing, "", "")

                Else 'return empty json
                    ' With no feature flag on, nothing is parsed or sent; the default output
                    ' object is serialized and returned.
                    outdata = JsonConvert.SerializeObject(newcheckEmailOutput)
                End If

                Return outdata

            Catch ex As WebException
                Throw
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Overload that takes the bus object. It turns filters_str into filters, then checks the
        ''' bus with CheckEmail.
        ''' </summary>
        Public Function checkEmail_new3(
            checkEmailInput As checkEmailBus,
            ByRef email As emailData,
            Optional ct As System.Threading.CancellationToken = Nothing
        ) As String
            ' When filters_str is Nothing or empty, any filters already on the bus are left
            ' untouched.
            If checkEmailInput.filters_str IsNot Nothing AndAlso checkEmailInput.filters_str <> String.Empty Then
                createLogEntry(LogEntryType.Debug, $"- filters as string", "", Nothing, "", "")
                Dim filters_dict As Dictionary(Of String, API_Regex_filters)
                Try

                    filters_dict = JsonConvert.DeserializeObject(Of Dictionary(Of String, API_Regex_filters))(checkEmailInput.filters_str)
                    createLogEntry(LogEntryType.Debug, $"- converted filters to dictionary", "", Nothing, "", "")

                Catch exFilters As Exception
                    createLogEntry(LogEntryType.Debug, $"- error converting filters to dictionary", "", Nothing, "", "")
                    ' If the string cannot be parsed, the error is logged and filters is set to
                    ' Nothing, which replaces any filters already on the bus.
                    filters_dict = Nothing
                End Try
                checkEmailInput.filters = filters_dict
            End If
            Return CheckEmail(checkEmailInput, email)
        End Function

    End Class

End Module
