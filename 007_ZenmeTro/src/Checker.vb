' Collects the details of an outgoing Outlook item, has them checked remotely, and turns the
' response into warning dialogs, recorded answers, compliance alerts and property stamps on the
' item. Recipient and sender addresses are resolved through ordered chains of Outlook and MAPI
' sources (GetRecipientAddress, GetSenderAddressDetails, GetSenderName). Distribution lists are
' expanded through LDAP or Outlook membership, and autocomplete entries are matched by prefix to
' list similar addresses. CallCheckEmail fills the response string and retries through
' ShowRetryMessage; CallUserResponse then reads that string, the caller's running stopwatch and
' the module-level TimeOfAPICall. CallUserResponse also sets the cancel and errorTrack flags that
' AddSignature takes as input. COM objects taken from Outlook are released in Finally blocks by
' the method that fetched them.
Imports ZenmeTroAPI.af
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Redemption
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Zenbetra.Common.Extensions
Imports Zenbetra.Common.Logging
Imports Zenbetra.MAPI
Imports Zenbetra.Outlook.Filters.Signature
Imports Zenbetra.Outlook.Objects
Imports Zenbetra.API.Model.ApiExternal
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' Members of a Module are shared, so TimeOfAPICall and the module-level values this code reads and
''' writes, such as proxy_type, storedReplyRecips and the autocomplete dictionary, are process-wide
''' state seen by all callers.
''' </summary>
Public Module Checker

    ''' <summary>
    ''' Read by CallUserResponse as the request time. The gap between click_time and this value is
    ''' logged as the "addin" timing and subtracted when estimating network time, so it must be set
    ''' for the current check before CallUserResponse runs.
    ''' </summary>
    Public Property TimeOfAPICall As DateTime
    Public Property LastCheckEmailPRSearchKey As String

    ''' <summary>
    ''' Converts the Outlook item to its Redemption RDO counterpart through the shared MAPI session
    ''' and runs the multithreaded check on it, using the UI context's cancellation token. The
    ''' rule-hit flag is a local whose result is discarded.
    ''' </summary>
    Public Sub CheckEmailTest(ByVal Item As Object)
        Try
            Dim rulehit = False
            MultithreadedChecker.CheckEmail(Zenbetra.MAPI.MAPIManager.RdoSession.GetRDOObjectFromOutlookObject(Item), rulehit, True, Zenbetra.Common.Windows.WindowsAPIManager.UIContext.CancellationTokenSource.Token)
        Catch ex As Exception
            ' No tracking ID exists at this point, so the error is logged without one.
            Module1.createLogEntry(LogEntryType.Error, "general error", , ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the bus to the emailData payload. Counts are taken from the lists just assigned, so
    ''' num_attachments and recip_count match them; the folder is fixed to "sent", and ignore and
    ''' spread start False. BodyCharCount is the trimmed body length: a body of two spaces, "Hi" and
    ''' a line break gives 2. emailBody, emailAttachments, ai_recipients and sender are dereferenced
    ''' without a check, so none may be Nothing.
    ''' </summary>
    Public Function CreateEmail(checkEmailInput As checkEmailBus) As emailData
        Dim email = New emailData() With {.attachments = checkEmailInput.emailAttachments}
        email.num_attachments = email.attachments.Count
        ' Each recipient is copied into a new contact object holding only these five fields, so
        ' the payload's contacts are separate objects from the newRecipient entries.
        email.recipients = checkEmailInput.ai_recipients.Select(Function(x) New contact() With {.address = x.address, .email_domain = x.email_domain, .email_name = x.email_name, .name = x.name, .recipient_type = x.recipient_type}).ToList
        email.recip_count = email.recipients.Count
        email.timestamp = checkEmailInput.click_time
        email.reply_to = checkEmailInput.replyTo
        email.TS_tracking_ID = checkEmailInput.TS_tracking_ID
        email.ts_email_id = checkEmailInput.TS_email_Id
        email.folder = "sent"
        email.subject = checkEmailInput.emailSubject
        email.BodyCharCount = checkEmailInput.emailBody.Trim().Length
        email.ignore = False
        email.message_id = String.Empty
        email.subject_words = New List(Of String)
        email.spread = False
        ' Left Nothing here; the filter results for the same bus are built by
        ' CreateRegexFiltersReturn.
        email.regex_filters_return = Nothing
        email.sender = New sender() With {.address = checkEmailInput.sender.address, .send_on_behalf_of = checkEmailInput.sender.send_on_behalf_of, .name = checkEmailInput.sender.name}
        Return email
    End Function

    ''' <summary>
    ''' Runs each regex filter in checkEmailInput.filters against the body forms, subject,
    ''' attachment names and attachment data, and returns a dictionary from filter key to the
    ''' matches found. Filters that throw or return no matches are left out. For example, filters A
    ''' and B where A yields one match and B none give a dictionary holding only A.
    ''' </summary>
    Public Function CreateRegexFiltersReturn(checkEmailInput As checkEmailBus) As Dictionary(Of String, List(Of String))
        Dim emailHTMLBody As String = String.Empty
        Dim emailContentBody As String = String.Empty
        Dim attachmentNames As List(Of String) = Nothing
        Dim regex_filters_return As List(Of String) = Nothing
        ' splitEmailBody fills both ByRef strings from the raw body, giving an HTML form and a
        ' content form that check_AI_regex tests alongside the raw body.
        splitEmailBody(checkEmailInput.emailBody, emailHTMLBody, emailContentBody)

        ' Only attachment names are collected here; the attachment contents reach the filters
        ' separately through attachmentData.
        attachmentNames = New List(Of String)
        For Each attachment As ZenmeTroAPI.af.attachment In checkEmailInput.emailAttachments
            attachmentNames.Add(attachment.name)
        Next

        ' The JSON input object serves only as a holder for its regex_filters_return dictionary,
        ' which is what this function returns.
        Dim api_checkEmailInput = New API_CheckEmailInput_JSON

        For Each filter As KeyValuePair(Of String, API_Regex_filters) In checkEmailInput.filters
            ' Reset before each filter so that a failed check cannot leave the previous filter's
            ' matches in place.
            regex_filters_return = Nothing
            Try
                regex_filters_return = check_AI_regex(filter.Value, String.Empty, checkEmailInput.emailBody, emailHTMLBody, emailContentBody, String.Empty, checkEmailInput.emailSubject,
                                                  attachmentNames, checkEmailInput.attachmentData)
            Catch ex As Exception
                ' A filter that throws is treated like one with no matches, and the remaining
                ' filters still run.
                regex_filters_return = Nothing
            End Try
            ' The ContainsKey guard keeps Add from throwing if a key repeats, so the first
            ' non-empty result for a key is the one kept.
            If Not regex_filters_return Is Nothing AndAlso regex_filters_return.Count > 0 AndAlso Not api_checkEmailInput.regex_filters_return.ContainsKey(filter.Key) Then
                api_checkEmailInput.regex_filters_return.Add(filter.Key, regex_filters_return)
            End If
        Next

        Return api_checkEmailInput.regex_filters_return

    End Function
    ''' <summary>
    ''' Builds one ExtractedDataMapiPropertySet for each configured extractor that has a
    ''' Message-location scope and uses the mapi_property method, reading each named property from
    ''' the item through COMHelper. With no extractors, or none that qualify, the result is an empty
    ''' list rather than Nothing.
    ''' </summary>
    Private Function GetExtractedData(item As Object) As List(Of ElveNix.IO.ExtractedDataBase)
        Dim results = New List(Of ElveNix.IO.ExtractedDataBase)
        If Settings.Extractors IsNot Nothing AndAlso Settings.Extractors.Count > 0 Then
            For Each extractor As ElveNix.IO.Extractor In Settings.Extractors
                ' Only scan emailisfrom scopes
                For Each scope As ElveNix.IO.Scope In extractor.Scopes
                    If scope.Location = ElveNix.IO.LocationType.Message Then
                        Dim nativeExtractor As ElveNix.IO.ExtractorMapiProperty
                        Select Case extractor.Method
                            Case ElveNix.IO.MethodType.mapi_property
                                ' The exact-type test excludes subclasses of
                                ' ExtractorMapiProperty, so only that concrete type is cast and
                                ' read.
                                If extractor.GetType() Is GetType(ElveNix.IO.ExtractorMapiProperty) Then
                                    nativeExtractor = CType(extractor, ElveNix.IO.ExtractorMapiProperty)
                                    Dim result = New ElveNix.IO.ExtractedDataMapiPropertySet
                                    result.ExtractorId = extractor.Id
                                    result.Properties = New List(Of ElveNix.IO.MapiProperty)
                                    For Each name As String In nativeExtractor.Names
                                        ' Each value is stored as returned, paired with its name,
                                        ' so the set keeps the order of nativeExtractor.Names.
                                        Dim value = COMHelper.GetMapiProperty(item, name)
                                        result.Properties.Add(New ElveNix.IO.MapiProperty With {.Name = name, .Value = value})
                                    Next
                                    results.Add(result)
                                End If
                        End Select

                        ' Leaves the scope loop after the first Message scope, so an extractor
                        ' with several such scopes still contributes at most one result.
                        Exit For
                    End If
                Next
            Next
        End If
        Return results
    End Function
    ''' <summary>
    ''' Calls the remote check and stores the raw response in API_CheckEmailReturnStr. The string is
    ''' empty on failure or when neither AIgood nor RBgood is set. On an exception, errorTrack is
    ''' set; when rechecking is enabled, ShowRetryMessage asks whether to try again, send unchecked
    ''' or return to the draft, and cancel carries the return choice back to the caller.
    ''' </summary>
    Public Sub CallCheckEmail(ByRef checkEmailInput As checkEmailBus, ByRef API_CheckEmailReturnStr As String, ByRef ZenmeTroAPI As ZenmeTroAPI.af, ByRef errorTrack As Boolean, ByRef cancel As Boolean, ByRef email As emailData)
        'check on timer etc
        Dim recheckTimes1 As Integer = 0
        ' Set only in the exception handlers and cleared after each accepted retry; it decides
        ' whether the retry prompt appears at the bottom of the loop.
        Dim retry1 As Boolean = False
        Dim total_check_watch As New Stopwatch
        Try
            ' recheckTimes1 starts at 0 and only increases, so this condition never ends the loop;
            ' every exit goes through an Exit Do below.
            Do While recheckTimes1 > -1
                Try
                    ' When neither AIgood nor RBgood is set, no call is made and the empty result
                    ' does not count as an error, so errorTrack keeps the value the caller passed.
                    If checkEmailInput.AIgood OrElse checkEmailInput.RBgood Then
                        ' The machine name and current proxy type are written into the input on
                        ' every attempt, so a retry sends whatever proxy type the previous attempt
                        ' left.
                        checkEmailInput.machine_name = computer_name
                        checkEmailInput.proxyType = Module1.proxy_type
                        createLogEntry(LogEntryType.Debug, "calling callCheckEmail", "Proxy_type: " & checkEmailInput.proxyType, , , checkEmailInput.TS_tracking_ID)
                        API_CheckEmailReturnStr = BackgroundCheck.TimeoutCheck(checkEmailInput, email)
                        ' Copies the proxyType the input holds after the call back into the
                        ' module-level proxy_type, so a value changed during the call is used by
                        ' later checks.
                        proxy_type = checkEmailInput.proxyType
                        createLogEntry(LogEntryType.Debug, "after callCheckEmail", "Proxy_type: " & proxy_type, , , checkEmailInput.TS_tracking_ID)
                    Else
                        createLogEntry(LogEntryType.Warning, "AIgood or RB good false", checkEmailInput.AIgood & " - " & checkEmailInput.RBgood, , , checkEmailInput.TS_tracking_ID)
                        API_CheckEmailReturnStr = String.Empty
                    End If
                    Try
                        'testing of JObject Parse
                        Dim jsonIn As String = JObject.Parse(API_CheckEmailReturnStr).ToString(Formatting.None, New JsonConverter() {New Converters.KeyValuePairConverter})
                        createLogEntry(LogEntryType.Info, "Check Email Response", jsonIn)
                    Catch ex As Exception
                        createLogEntry(LogEntryType.Debug, "Failed to Parse response of check call", , ex)
                    End Try

                    ' A call that returns without throwing leaves the loop at once, so the retry
                    ' prompt only ever follows an exception.
                    Exit Do
                Catch ex As WebException
                    ' Timeouts get their own log message; both cases then clear the response, mark
                    ' the error and request a retry in the same way.
                    If ex.Status = WebExceptionStatus.Timeout Then
                        createLogEntry(LogEntryType.Error, "Connection timed out trying to retrieve data from cloud", , ex, , checkEmailInput.TS_tracking_ID)
                    Else
                        createLogEntry(LogEntryType.Error, "Error trying to retrieve update from cloud", , ex, , checkEmailInput.TS_tracking_ID)
                    End If
                    API_CheckEmailReturnStr = String.Empty
                    ' When rechecking is disabled, retry1 stays False and the loop exits below
                    ' after a single failed attempt.
                    If Settings.IsReCheckEnabled Then
                        retry1 = True
                    End If
                    ' errorTrack is set on each failed attempt and is not cleared by a later
                    ' successful retry here; CallUserResponse clears it when synccode is 0.
                    errorTrack = True
                Catch ex As Exception
                    API_CheckEmailReturnStr = String.Empty
                    createLogEntry(LogEntryType.Error, "Error trying to retrieve update from cloud", , ex, , checkEmailInput.TS_tracking_ID)
                    If Settings.IsReCheckEnabled Then
                        retry1 = True
                    End If
                    errorTrack = True
                Finally
                End Try

                Try
                    If Settings.IsReCheckEnabled AndAlso retry1 Then
                        ' ShowRetryMessage runs before cancel is read, so a cancel set by its No
                        ' choice is seen in the same test. Yes returns True with cancel unchanged,
                        ' and the loop calls again. Add and a closed dialog return False and exit
                        ' with cancel still False. No returns True but exits because cancel is now
                        ' set.
                        If Not ShowRetryMessage(cancel, recheckTimes1, recheck_limit, checkEmailInput.TS_tracking_ID) Or cancel Then
                            Exit Do
                        End If
                        recheckTimes1 += 1
                        retry1 = False
                    Else
                        Exit Do
                    End If
                Catch ex As Exception
                    ' An error here is logged without leaving the loop, so control returns to the
                    ' top and the check is called again.
                    createLogEntry(LogEntryType.Error, "Error doing retry email", , ex, , checkEmailInput.TS_tracking_ID)
                End Try

            Loop
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", , ex, , checkEmailInput.TS_tracking_ID)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the retry dialog and maps the choice to a result. "Yes" returns True so the caller
    ''' retries; "No" sets cancel and also returns True, leaving the caller to act on cancel. "Add"
    ''' and any other selection return False, and so does an exception.
    ''' </summary>
    Public Function ShowRetryMessage(ByRef cancel As Boolean, retryCount As Integer, retryLimit As Integer, TS_tracking_ID As String) As Boolean
        Dim responseVariable As String = String.Empty
        Dim toolTipText As String = String.Empty
        Dim displayMessage As String = String.Empty
        Try
            Dim buttonsText As String = String.Empty
            Dim messageBoxText As String = String.Empty
            ' Each branch of the Select returns, so the loop body runs only once and the condition
            ' is never re-tested after a dialog.
            While responseVariable = String.Empty

                ' The connectivity test only picks the button set and the wording; both messages
                ' describe the same three choices.
                If NetworkConnections.CheckInternetConnectionIsAvailable() Then
                    buttonsText = "Recheck"
                    messageBoxText = "Caution! Zenbetra server cannot be reached to check your email, please select one of the below options." & vbCrLf & vbCrLf & vbCrLf & "CHECK: Try to check again" & vbCrLf & vbCrLf & "SEND: Continue sending the email without checking" & vbCrLf & vbCrLf & "RETURN: Go back your email draft"
                Else
                    buttonsText = "Recheck_offline"
                    messageBoxText = "It looks like you are currently offline and therefore Zenbetra is unable to check your email, please select one of the below options." & vbCrLf & vbCrLf & vbCrLf & "CHECK: Try to check again" & vbCrLf & vbCrLf & "SEND: Continue sending the email without checking" & vbCrLf & vbCrLf & "RETURN: Go back your email draft"
                End If

                ' The three False values sit in the positions CallUserResponse fills with the add,
                ' justification and override switches from the response, so none of those options
                ' is offered here.
                Dim warning2 As New RuleWarningMsgBox(messageBoxText, String.Empty, buttonsText, "Zenbetra Warning", False, False, False)
                warning2.ShowDialog(COMHelper.GetParentWin32Window)
                createLogEntry(LogEntryType.Error, "Retry message shown", warning2.UserSelection, , , TS_tracking_ID)
                Select Case warning2.UserSelection
                    Case "Yes"
                        responseVariable = "yes"
                        Return True
                    Case "Add"
                        responseVariable = "send"
                        Return False 'action is user no longer wants to check Email
                    Case "No"
                        responseVariable = "no"
                        cancel = True
                        Return True
                    Case Else
                        ' A closed dialog or an unexpected selection returns False, which leaves
                        ' the caller's retry loop with cancel still False, the same outcome as
                        ' Add.
                        responseVariable = "na"
                        Return False
                End Select
            End While
            Return False
        Catch ex As Exception
            'send log that there has been an error 
            createLogEntry(LogEntryType.Error, "General error", , ex, , TS_tracking_ID)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Turns the check response into user interaction and reporting. It stops the caller's
    ''' stopwatch to get the total time and parses the response. It then shows a warning for each
    ''' action group that carries a message while the send is not yet cancelled, records each
    ''' answer, gathers compliance alerts, and posts all answers on a background thread. cancel is
    ''' the shared outcome: No, Ok or a declined recipient confirmation sets it, and later groups
    ''' are then skipped without a dialog.
    ''' </summary>
    Public Sub CallUserResponse(ByRef API_CheckEmailReturnStr As String, ByRef API_CheckEmailReturn As API_CheckEmailOutput, ByRef ZenmeTroAPI As ZenmeTroAPI.af, ByRef errorTrack As Boolean, ByRef total_check_watch As Stopwatch, ByRef checkEmailInput As checkEmailBus, test As Boolean, Optional ByRef Item As Object = Nothing, Optional ByRef cancel As Boolean = False)
        Dim cloudCheckTime As Double
        Dim networkTimeTaken As Double
        Dim api_checkEmailResponse = New Zenbetra.API.Model.ApiExternal.CheckEmailUserResponse.CheckEmailUserResponseInput()
        Dim responseVariable As String = String.Empty
        Dim totalResponse As Double
        Dim internalTimingString As String = String.Empty
        Dim send_compliance_emails = False
        Try
            createLogEntry(LogEntryType.Binding, "checking for user response", , , , checkEmailInput.TS_tracking_ID)
            ' total_check_watch must already be running from the start of the check. Stopping it
            ' here makes its elapsed time the add-in total; for example, 1200.4 ms becomes 1200
            ' after SetTime.
            total_check_watch.Stop()
            totalResponse = SetTime(total_check_watch.Elapsed.TotalMilliseconds)
            checkEmailInput.timings.addin_total = totalResponse
            ' Reset so that the same stopwatch can be started again by the caller without carrying
            ' this time forward.
            total_check_watch.Reset()
            ' The timings are serialized after addin_total is set, so the logged internal_timings
            ' include the total.
            internalTimingString = JsonConvert.SerializeObject(checkEmailInput.timings)
            checkEmailInput.req_time = TimeOfAPICall
            ' Milliseconds from the user's click to the request time; a request made 250 ms after
            ' the click gives 250. This value is logged under "addin".
            cloudCheckTime = checkEmailInput.req_time.Subtract(checkEmailInput.click_time).TotalMilliseconds
            If API_CheckEmailReturnStr <> String.Empty Then
                ' A deserialization failure goes to the outer Catch, which skips all dialogs,
                ' alerts and posting.
                API_CheckEmailReturn = JsonConvert.DeserializeObject(Of API_CheckEmailOutput)(API_CheckEmailReturnStr)
                createLogEntry(LogEntryType.Debug, "API_CheckEmailReturn.synccode", API_CheckEmailReturn.synccode, , , checkEmailInput.TS_tracking_ID)
                ' synccode 0 is the only value handled as a completed check. It clears errorTrack,
                ' while any other value leaves errorTrack as CallCheckEmail set it.
                If API_CheckEmailReturn.synccode = 0 Then
                    errorTrack = False
                    ' Network time is what remains of the total after the add-in and server
                    ' stages. For example, a total of 1200 with add-in 250, queuing 50, middleware
                    ' 100, rulebuilder 300 and ai 200 leaves 300 ms.
                    networkTimeTaken = totalResponse - cloudCheckTime - API_CheckEmailReturn.timings.queuing - API_CheckEmailReturn.timings.middleware - API_CheckEmailReturn.timings.rulebuilder - API_CheckEmailReturn.timings.ai
                    If API_CheckEmailReturn.responses IsNot Nothing AndAlso API_CheckEmailReturn.responses.Count > 0 Then
                        With api_checkEmailResponse
                            .ApiToken = CR_Token
                            .Username = UserName
                            ' UserName must contain "@": the domain is the text after the first
                            ' "@" up to any second one. A name without "@" makes the index throw;
                            ' the outer Catch logs it and no answers are posted.
                            .UserDomain = Split(UserName, "@")(1)
                            .RbUsername = UserName
                            .YesAndAddResponse = New List(Of String)
                            .Responses = New List(Of Zenbetra.API.Model.ApiExternal.CheckEmailUserResponse.CheckEmailUserResponseProduct)
                            .MachineName = computer_name
                            .TsEmailId = checkEmailInput.TS_email_Id
                            .TsTrackingId = checkEmailInput.TS_tracking_ID
                            ' Collects compliance alerts across all action groups, so the email is
                            ' saved to disk once and all alerts share that one file.
                            Dim alerts As New List(Of ComplianceAlert)
                            For Each actionGroup As API_CheckEmailOutputResponse In API_CheckEmailReturn.responses
                                Dim hasAddSelected = False
                                Dim selection As Object = Nothing
                                Dim item_selection As AddressSelect
                                Dim userResponse = New Zenbetra.API.Model.ApiExternal.CheckEmailUserResponse.CheckEmailUserResponseProduct()
                                userResponse.LogId = actionGroup.log_id
                                userResponse.Response = String.Empty
                                userResponse.Product = actionGroup.product
                                userResponse.UserShownMessage = False
                                ' RTF text takes precedence over the plain message. hasRtfText
                                ' selects the context-based dialog below and also tells
                                ' CreateAlertMessage to use RTF markup.
                                Dim hasRtfText As Boolean = actionGroup.MessageBox IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(actionGroup.MessageBox.RTF.Text)
                                If Not String.IsNullOrWhiteSpace(actionGroup.message) OrElse hasRtfText Then
                                    ' Once an earlier group has cancelled the send, this group
                                    ' shows no dialog. Its Response stays empty and
                                    ' UserShownMessage stays False, but it is still posted below
                                    ' if it has a positive log id.
                                    If Not cancel Then
                                        If actionGroup.yes_and_add IsNot Nothing AndAlso actionGroup.yes_and_add.Count > 0 Then
                                            hasAddSelected = True
                                        End If
                                        ' The timing line is logged at Error level when the total
                                        ' exceeds check_threshold, otherwise at Debug. It is
                                        ' logged again for every action group and in each outcome
                                        ' branch.
                                        If totalResponse > check_threshold Then
                                            createLogEntry(LogEntryType.Error, "CheckEmail_time", , , """total_response"": " & totalResponse & ", ""network"": " & networkTimeTaken & ", ""addin"": " & cloudCheckTime & ", ""queuing"": " & API_CheckEmailReturn.timings.queuing & ", ""middleware"": " & API_CheckEmailReturn.timings.middleware & ", ""rulebuilder"": " & API_CheckEmailReturn.timings.rulebuilder & ", ""ai"": " & API_CheckEmailReturn.timings.ai & ", ""request_id"": " & API_CheckEmailReturn.timings.request_id & ", ""internal_timings"": " & internalTimingString, checkEmailInput.TS_tracking_ID)
                                        Else
                                            createLogEntry(LogEntryType.Debug, "CheckEmail_time", , , """total_response"": " & totalResponse & ", ""network"": " & networkTimeTaken & ", ""addin"": " & cloudCheckTime & ", ""queuing"": " & API_CheckEmailReturn.timings.queuing & ", ""middleware"": " & API_CheckEmailReturn.timings.middleware & ", ""rulebuilder"": " & API_CheckEmailReturn.timings.rulebuilder & ", ""ai"": " & API_CheckEmailReturn.timings.ai & ", ""request_id"": " & API_CheckEmailReturn.timings.request_id & ", ""internal_timings"": " & internalTimingString, checkEmailInput.TS_tracking_ID)
                                        End If

                                        ' Repeats the dialog until an answer fills Response. The
                                        ' dialog is shown again after a Yes or Add whose recipient
                                        ' confirmation is declined, an Add whose address selection
                                        ' returns empty, or any selection not handled below.
                                        While userResponse.Response = String.Empty
                                            'Disaply Message
                                            Dim fullMessage As String = String.Empty
                                            Dim meetingMessage As String = String.Empty
                                            Dim fullMoreDetailsMessage As String = String.Empty
                                            ' A meeting item gets a note listing its sendable
                                            ' recipients. CreateAlertMessage returns an empty
                                            ' string when the sendable count equals the number of
                                            ' checked recipients, and the note is then left out.
                                            If TypeOf Item Is Outlook.MeetingItem Then
                                                meetingMessage = CreateAlertMessage(CType(Item, Outlook.MeetingItem), checkEmailInput.TS_tracking_ID, checkEmailInput.ai_recipients.Count, hasRtfText)
                                            End If

                                            If hasRtfText Then
                                                'Remove closing brackets of rtf text so the meeting add-on alert can be appended before the end
                                                fullMessage &= actionGroup.MessageBox.RTF.Text
                                                If Not String.IsNullOrWhiteSpace(meetingMessage) Then
                                                    ' Drops the final character, which is the RTF
                                                    ' group's closing brace, appends the note after a
                                                    ' line break in font 0 at 20 half-points, and then
                                                    ' restores the brace. For example, "{\rtf1 Hi}"
                                                    ' becomes "{\rtf1 Hi\line\f0\fs20 Note...}".
                                                    fullMessage = fullMessage.Substring(0, fullMessage.Length - 1) + String.Format("\line\f0\fs20 {0}", meetingMessage) + "}"
                                                End If
                                                ' The dialog context receives both the RTF and the
                                                ' plain-text forms of the message and its details
                                                ' under fixed keys; only AlertMessage carries the
                                                ' meeting note.
                                                Dim messageDict As New Dictionary(Of String, String)
                                                messageDict.Add("AlertMessage", fullMessage)
                                                messageDict.Add("AlertDetailedMessage", actionGroup.MessageBox.RTF.MoreDetails)
                                                messageDict.Add("AlertPlaintextMessage", actionGroup.MessageBox.PlainText.Text)
                                                messageDict.Add("AlertDetailedPlaintextMessage", actionGroup.MessageBox.PlainText.MoreDetails)
                                                createLogEntry(LogEntryType.Debug, fullMessage)
                                                selection = New Zenbetra.Outlook.WPF.ViewModels.WarningMessageBoxContext(messageDict, actionGroup.action, "Zenbetra Warning", hasAddSelected,
                                                        actionGroup.show_justification, actionGroup.justifications, actionGroup.show_request_override, Settings.WarningIcon, Settings.RightAlignedWarningIcon,
                                                        hasRtfText)
                                                ' This dialog is displayed through Helper together
                                                ' with the item, whereas the older message box below
                                                ' is shown with ShowDialog against the parent window
                                                ' from COMHelper.
                                                Helper.DisplayWarningMessage(selection, Item)
                                            Else
                                                'Older alert messages sent to the add-ins before the RTF change
                                                If actionGroup.MessageBox IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(actionGroup.MessageBox.PlainText.Text) Then
                                                    ' Prefers the structured plain text when the
                                                    ' response has a MessageBox, and falls back to the
                                                    ' older message and more_details fields otherwise.
                                                    fullMessage &= actionGroup.MessageBox.PlainText.Text
                                                    fullMoreDetailsMessage &= actionGroup.MessageBox.PlainText.MoreDetails
                                                Else
                                                    fullMessage &= actionGroup.message
                                                    fullMoreDetailsMessage &= actionGroup.more_details
                                                End If

                                                If Not String.IsNullOrWhiteSpace(meetingMessage) Then
                                                    ' In plain text, the note already begins with two
                                                    ' line breaks from CreateAlertMessage, so it is
                                                    ' appended directly.
                                                    fullMessage &= meetingMessage
                                                End If

                                                selection = New RuleWarningMsgBox(fullMessage, fullMoreDetailsMessage, actionGroup.action, "Zenbetra Warning",
                                                    hasAddSelected, actionGroup.show_justification, actionGroup.show_request_override)
                                                selection.ShowDialog(COMHelper.GetParentWin32Window)
                                            End If
                                            ' Set after any dialog, including one whose answer
                                            ' leaves Response empty and makes the dialog reappear.
                                            userResponse.UserShownMessage = True
                                            createLogEntry(LogEntryType.Debug, "New rule warning created", selection.UserSelection, , , checkEmailInput.TS_tracking_ID)
                                            ' selection is typed Object, so UserSelection,
                                            ' Justification, GetJustificationString and
                                            ' RequestOverridden are resolved by late binding on
                                            ' whichever dialog type was created.
                                            Select Case selection.UserSelection
                                                Case "Yes"
                                                    If actionGroup.tick_recipients.Count > 0 Then
                                                        ' Declining the tick-recipients confirmation sets
                                                        ' cancel and leaves Response empty, so the warning
                                                        ' is shown again. Confirming on a later pass sets
                                                        ' cancel back to False.
                                                        cancel = Not user_confirmed_recipients(actionGroup, checkEmailInput.TS_tracking_ID)
                                                    End If
                                                    If cancel Then
                                                        userResponse.Response = String.Empty
                                                    Else
                                                        userResponse.Response = "yes"
                                                    End If
                                                Case "Add"
                                                    If actionGroup.tick_recipients.Count > 0 Then
                                                        cancel = Not user_confirmed_recipients(actionGroup, checkEmailInput.TS_tracking_ID)
                                                    End If
                                                    If cancel Then
                                                        userResponse.Response = String.Empty
                                                    Else
                                                        ' The address selection dialog supplies the stored
                                                        ' Response, and its chosen addresses are appended to
                                                        ' the shared YesAndAddResponse list; Concat builds a
                                                        ' new list rather than adding in place.
                                                        item_selection = New AddressSelect(actionGroup.yes_and_add, actionGroup.log_id, actionGroup.product, UserName, 0)
                                                        item_selection.ShowDialog(COMHelper.GetParentWin32Window)
                                                        userResponse.Response = item_selection.userResponse
                                                        api_checkEmailResponse.YesAndAddResponse = New List(Of String)(api_checkEmailResponse.YesAndAddResponse.Concat(item_selection.yes_and_add_response))
                                                    End If
                                                Case "No"
                                                    userResponse.Response = "no"
                                                    ' No and Ok both end the send. Setting cancel also
                                                    ' suppresses dialogs for the remaining groups and
                                                    ' changes which compliance alerts qualify below.
                                                    cancel = True
                                                Case "Ok"
                                                    userResponse.Response = "ok"
                                                    cancel = True
                                            End Select
                                            ' The justification is read the way each dialog
                                            ' exposes it: as a property on the message box, or
                                            ' through a method on the dialog context.
                                            If actionGroup.show_justification Then
                                                If TypeOf selection Is RuleWarningMsgBox Then
                                                    userResponse.Justification = selection.Justification
                                                ElseIf TypeOf selection Is Zenbetra.Outlook.WPF.ViewModels.WarningMessageBoxContext Then
                                                    userResponse.Justification = selection.GetJustificationString()
                                                End If
                                            End If

                                            ' RequestOverride is read only when the group offers
                                            ' it. It feeds the only_email_on_request rule for
                                            ' compliance alerts below.
                                            If actionGroup.show_request_override Then
                                                userResponse.RequestOverride = selection.RequestOverridden
                                            End If
                                        End While
                                    End If
                                Else
                                    ' A group with neither a message nor RTF text shows nothing
                                    ' and only logs the timing line.
                                    If totalResponse > check_threshold Then
                                        createLogEntry(LogEntryType.Error, "CheckEmail_time", , , """total_response"": " & totalResponse & ", ""network"": " & networkTimeTaken & ", ""addin"": " & cloudCheckTime & ", ""queuing"": " & API_CheckEmailReturn.timings.queuing & ", ""middleware"": " & API_CheckEmailReturn.timings.middleware & ", ""rulebuilder"": " & API_CheckEmailReturn.timings.rulebuilder & ", ""ai"": " & API_CheckEmailReturn.timings.ai & ", ""request_id"": " & API_CheckEmailReturn.timings.request_id & ", ""internal_timings"": " & internalTimingString, checkEmailInput.TS_tracking_ID)
                                    Else
                                        createLogEntry(LogEntryType.Debug, "CheckEmail_time", , , """total_response"": " & totalResponse & ", ""network"": " & networkTimeTaken & ", ""addin"": " & cloudCheckTime & ", ""queuing"": " & API_CheckEmailReturn.timings.queuing & ", ""middleware"": " & API_CheckEmailReturn.timings.middleware & ", ""rulebuilder"": " & API_CheckEmailReturn.timings.rulebuilder & ", ""ai"": " & API_CheckEmailReturn.timings.ai & ", ""request_id"": " & API_CheckEmailReturn.timings.request_id & ", ""internal_timings"": " & internalTimingString, checkEmailInput.TS_tracking_ID)
                                    End If
                                End If

                                ' Only groups with a positive log id are posted back; the others
                                ' are logged but not sent. log_id is nullable, so the Nothing test
                                ' has to come first.
                                If Not actionGroup.log_id Is Nothing AndAlso CInt(actionGroup.log_id) > 0 Then
                                    api_checkEmailResponse.Responses.Add(userResponse)
                                End If
                                createLogEntry(LogEntryType.Info, "Evaluated Filter", JsonConvert.SerializeObject(userResponse, Formatting.None))
                                Try ' try setting up compliance alert
                                    ' Compliance alerts are never collected in test mode.
                                    ' send_compliance_emails is set True afresh for each entry
                                    ' that has forward_to recipients and is then narrowed by the
                                    ' rules below, so one entry's outcome does not decide the
                                    ' next.
                                    If test = False AndAlso actionGroup.compliance_alert_data IsNot Nothing AndAlso actionGroup.compliance_alert_data.Count > 0 Then
                                        For Each complianceDetails In actionGroup.compliance_alert_data
                                            If complianceDetails.forward_to IsNot Nothing AndAlso complianceDetails.forward_to.Count > 0 Then
                                                send_compliance_emails = True
                                                If Not selection Is Nothing Then
                                                    ' selection is Nothing when no dialog was shown for
                                                    ' this group; UserSelection and
                                                    ' UserJustificationText then keep whatever values
                                                    ' the response supplied.
                                                    complianceDetails.UserSelection = IIf(String.IsNullOrWhiteSpace(selection?.UserSelection), "User Selection Not Found", selection?.UserSelection)
                                                    If actionGroup.show_justification Then
                                                        If TypeOf selection Is RuleWarningMsgBox Then
                                                            complianceDetails.UserJustificationText = IIf(String.IsNullOrWhiteSpace(selection?.Justification), "(no justification added)", selection?.Justification)
                                                        ElseIf TypeOf selection Is Zenbetra.Outlook.WPF.ViewModels.WarningMessageBoxContext Then
                                                            complianceDetails.UserJustificationText = IIf(String.IsNullOrWhiteSpace(selection.GetJustificationString()), "(no justification added)", selection.GetJustificationString())
                                                        End If
                                                    Else
                                                        complianceDetails.UserJustificationText = "na"
                                                    End If
                                                End If
                                                complianceDetails.MessageType = If(actionGroup.action, "Action in Response Undefined")
                                                ' cancel here reflects this group and all earlier
                                                ' ones. After a cancel, an alert is sent only if
                                                ' email_on_no is set and only_email_on_request is
                                                ' not. Without a cancel, an only_email_on_request
                                                ' entry also needs an override request. For example,
                                                ' after Yes with no override, an entry with
                                                ' only_email_on_request False is sent, while one
                                                ' with True is not.
                                                If cancel Then
                                                    If complianceDetails.email_on_no = False Then
                                                        send_compliance_emails = False
                                                    End If
                                                    If complianceDetails.only_email_on_request Then
                                                        send_compliance_emails = False
                                                    End If
                                                Else
                                                    If complianceDetails.only_email_on_request = True And userResponse.RequestOverride = False Then
                                                        send_compliance_emails = False
                                                    End If
                                                End If
                                                ' The debugging flag suppresses all compliance
                                                ' alerts after the other rules have run.
                                                If DebuggingFlags.NO_COMPLIANCE_ALERT = True Then
                                                    send_compliance_emails = False
                                                End If
                                                If send_compliance_emails Then
                                                    alerts.Add(complianceDetails)
                                                End If
                                            End If
                                        Next
                                    End If
                                Catch ex As Exception
                                    createLogEntry(LogEntryType.Error, "Error sending logs", , ex, , checkEmailInput.TS_tracking_ID)
                                End Try
                            Next
                            ' Reflects the final cancel after all groups. It is passed to every
                            ' alert, so each alert records whether the email itself went out.
                            Dim sendable As Boolean = Not cancel
                            If alerts.Count > 0 Then
                                Dim fileName As String = String.Empty
                                ' One GUID names both the saved copy of the item and the alerts,
                                ' which ties the alerts to that file.
                                Dim emailGuid As Guid = Guid.NewGuid
                                Try
                                    AutoForwardBackground.saveEmailToFile(Item, TempFolderPath, emailGuid.ToString(), fileName)
                                    For Each toSend In alerts
                                        AutoForwardBackground.sendLog(emailGuid.ToString(), toSend, AlertType.Compliance, sendable, fileName)
                                    Next
                                Catch ex As Exception
                                    createLogEntry(LogEntryType.Error, "Error sending compliance alerts", , ex, , checkEmailInput.TS_tracking_ID)
                                Finally
                                    ' The temporary copy is deleted whether or not the alerts were
                                    ' sent. fileName is filled by saveEmailToFile through its
                                    ' ByRef argument, so it is still empty if saving failed.
                                    AutoForwardBackground.deleteTempEmail(fileName)
                                End Try
                                If cancel Then
                                    createLogEntry(LogEntryType.Info, $"User cancelled send process but has {alerts.Count} compliance emails, starting send receive event")
                                    ' When the user cancelled, the item itself is not sent, so a
                                    ' send/receive is requested explicitly through the add-in's
                                    ' message queue.
                                    AddinModule.CurrentInstance.SendMessage(AddinModuleMessages.StartSendRecieve)
                                End If
                            End If

                            ' Removes addresses repeated across groups by the Concat merges above,
                            ' before the answers are logged and posted.
                            api_checkEmailResponse.YesAndAddResponse = api_checkEmailResponse.YesAndAddResponse.Distinct.ToList
                            ' The serialized object includes the ApiToken set above, so it passes
                            ' through HideApiToken before being logged.
                            createLogEntry(LogEntryType.Binding, "UserResponse upload string", Helper.HideApiToken(JsonConvert.SerializeObject(api_checkEmailResponse)), , , checkEmailInput.TS_tracking_ID)
                            ' Visual Basic does not allow ByRef parameters inside a lambda, so the
                            ' API object and the bus are copied to locals that the thread
                            ' captures.
                            Dim userResponseApi = ZenmeTroAPI
                            Dim userResponseBus = checkEmailInput
                            ' The post runs on its own thread, and this method returns without
                            ' waiting for it. Exceptions are caught inside the thread because an
                            ' unhandled exception on a thread ends the process.
                            Dim responseThread As New Thread(Sub()
                                                                 Try
                                                                     userResponseApi.sendUserResponse(api_checkEmailResponse, UserName)
                                                                 Catch ex As WebException
                                                                     createLogEntry(LogEntryType.Error, "Web Error trying send user response", , ex, , userResponseBus.TS_tracking_ID)
                                                                 Catch ex As Exception
                                                                     createLogEntry(LogEntryType.Error, "Error trying send user response", , ex, , userResponseBus.TS_tracking_ID)
                                                                 End Try
                                                             End Sub)
                            responseThread.Start()

                        End With
                    Else
                        ' In test mode, the user still sees a dialog stating that no warnings
                        ' would have appeared.
                        If test Then
                            Dim warning2 As New RuleWarningMsgBox("You would not have seen any messages." & vbCrLf, String.Empty, "Block", "Zenbetra Example Warning", False, False, False)
                            warning2.ShowDialog(COMHelper.GetParentWin32Window)
                        End If
                        createLogEntry(LogEntryType.Info, $"No Alerts to show for this email. Ts-Tracking-Id: {checkEmailInput.TS_tracking_ID}")
                    End If
                Else
                    ' A non-zero synccode is handled as a failed check: test mode shows an error
                    ' example, and errorTrack keeps its earlier value.
                    If test Then
                        Dim warning2 As New RuleWarningMsgBox("Error trying to check email." & vbCrLf, String.Empty, "Block", "Zenbetra Example Warning", False, False, False)
                        warning2.ShowDialog(COMHelper.GetParentWin32Window)
                    End If
                    If totalResponse > check_threshold Then
                        createLogEntry(LogEntryType.Error, "CheckEmail_time", , , """total_response"": " & totalResponse & ", ""network"": " & networkTimeTaken & ", ""addin"": " & cloudCheckTime & ", ""queuing"": " & API_CheckEmailReturn.timings.queuing & ", ""middleware"": " & API_CheckEmailReturn.timings.middleware & ", ""rulebuilder"": " & API_CheckEmailReturn.timings.rulebuilder & ", ""ai"": " & API_CheckEmailReturn.timings.ai & ", ""request_id"": " & API_CheckEmailReturn.timings.request_id & ", ""internal_timings"": " & internalTimingString, checkEmailInput.TS_tracking_ID)
                    Else
                        createLogEntry(LogEntryType.Debug, "CheckEmail_time", , , """total_response"": " & totalResponse & ", ""network"": " & networkTimeTaken & ", ""addin"": " & cloudCheckTime & ", ""queuing"": " & API_CheckEmailReturn.timings.queuing & ", ""middleware"": " & API_CheckEmailReturn.timings.middleware & ", ""rulebuilder"": " & API_CheckEmailReturn.timings.rulebuilder & ", ""ai"": " & API_CheckEmailReturn.timings.ai & ", ""request_id"": " & API_CheckEmailReturn.timings.request_id & ", ""internal_timings"": " & internalTimingString, checkEmailInput.TS_tracking_ID)
                    End If
                End If
            Else
                ' An empty response string means CallCheckEmail failed or skipped the call, so
                ' only the timing line is logged.
                If totalResponse > check_threshold Then
                    createLogEntry(LogEntryType.Error, "CheckEmail_time", , , """total_response"": " & totalResponse & ", ""network"": " & networkTimeTaken & ", ""addin"": " & cloudCheckTime & ", ""queuing"": " & API_CheckEmailReturn.timings.queuing & ", ""middleware"": " & API_CheckEmailReturn.timings.middleware & ", ""rulebuilder"": " & API_CheckEmailReturn.timings.rulebuilder & ", ""ai"": " & API_CheckEmailReturn.timings.ai & ", ""request_id"": " & API_CheckEmailReturn.timings.request_id & ", ""internal_timings"": " & internalTimingString, checkEmailInput.TS_tracking_ID)
                Else
                    createLogEntry(LogEntryType.Debug, "CheckEmail_time", , , """total_response"": " & totalResponse & ", ""network"": " & networkTimeTaken & ", ""addin"": " & cloudCheckTime & ", ""queuing"": " & API_CheckEmailReturn.timings.queuing & ", ""middleware"": " & API_CheckEmailReturn.timings.middleware & ", ""rulebuilder"": " & API_CheckEmailReturn.timings.rulebuilder & ", ""ai"": " & API_CheckEmailReturn.timings.ai & ", ""request_id"": " & API_CheckEmailReturn.timings.request_id & ", ""internal_timings"": " & internalTimingString, checkEmailInput.TS_tracking_ID)
                End If
            End If
        Catch ex As Exception
            ' Any failure above is logged, and the method returns with whatever cancel and
            ' errorTrack values had already been set.
            createLogEntry(LogEntryType.Error, "General error trying send user response", , ex, , checkEmailInput.TS_tracking_ID)
        End Try
    End Sub

    ''' <summary>
    ''' Gets a formatted warning message informing the end user about the calendar item affected by other recipients in the warning message box for meeting invites
    ''' </summary>
    ''' <param name="item">Operates assuming the item has message class IPM.Schedule.Meeting.Request</param>
    ''' <param name="TS_tracking_ID">Used for the logs</param>
    ''' <param name="checkedRecipientCount">Stops double displaying recipients if all of the recipients have already been displayed in the Check for the message box</param>
    ''' <param name="useRtfMarkup">Should the string returned be markd up with RTF codes for the colour red?</param>
    ''' <returns></returns>
    Private Function CreateAlertMessage(item As Outlook.MeetingItem, TS_tracking_ID As String, checkedRecipientCount As Integer, useRtfMarkup As Boolean) As String
        ' alertMessage is assigned only at the end, so an outer exception returns an empty string
        ' and no note is added.
        Dim alertMessage As String = String.Empty
        Try
            '1.3 Changed message to display message conditionally depending on the class of the meeting item
            Dim informationMessage As String = "Note: This warning message affects the calendar invite/update for following recipients:" & vbNewLine
            Dim informationMessageRecipients As String = String.Empty
            ' Any message class other than these two keeps the invite/update wording set above.
            If item.MessageClass = "IPM.Schedule.Meeting.Canceled" Then
                informationMessage = "Note: This warning message affects the calendar cancellation for following recipients:" & vbNewLine
            ElseIf item.MessageClass = "IPM.Schedule.Meeting.Request" Then
                informationMessage = "Note: This warning message affects the calendar request/update for following recipients:" & vbNewLine
            End If

            Dim recipients As Outlook.Recipients = Nothing
            Dim recipient As Outlook.Recipient = Nothing
            Dim recipientCount As Integer = 0
            Try
                recipients = item.Recipients
                ' Outlook collections are 1-based, so the index runs from 1 to Count.
                For i As Integer = 1 To recipients.Count
                    Try
                        recipient = recipients(i)
                        ' Sendable is read through late binding on Object. A recipient that fails
                        ' here is logged and skipped without stopping the others.
                        If CType(recipient, Object).Sendable Then
                            Dim recipientAddress As String = GetRecipientAddress(recipient, TS_tracking_ID)
                            ' Each address is prefixed by an RTF line break that selects colour 4,
                            ' or by a plain newline, to match the markup of the message it will
                            ' join.
                            Dim newLineString = IIf(useRtfMarkup, "\line\cf4", String.Format("{0}", vbNewLine))
                            informationMessageRecipients &= String.Format("{0} - {1}", newLineString, recipientAddress)
                            recipientCount += 1
                        End If
                    Catch ex As Exception
                        createLogEntry(LogEntryType.Error, "Error getting recipient.Sendable", , ex, , TS_tracking_ID)
                    Finally
                        If recipient IsNot Nothing Then
                            ' Each Recipient is released inside the loop, so COM references do not
                            ' build up across a long recipient list.
                            Marshal.ReleaseComObject(recipient)
                            recipient = Nothing
                        End If
                    End Try
                Next
            Catch ex As Exception
                createLogEntry(LogEntryType.Error, "Error getting sendable recipients", , ex, , TS_tracking_ID)
            Finally
                If recipients IsNot Nothing Then
                    Marshal.ReleaseComObject(recipients)
                    recipients = Nothing
                End If
            End Try

            ' Equal counts are taken to mean every sendable recipient was already shown. For
            ' example, 3 sendable and 3 checked recipients return an empty string, while 4
            ' sendable and 3 checked return the note listing all 4.
            If recipientCount = checkedRecipientCount Then
                Return String.Empty
            Else
                If useRtfMarkup Then
                    alertMessage = informationMessage + informationMessageRecipients
                Else
                    ' Plain text gets two leading line breaks to separate the note from the
                    ' warning; the RTF form needs none because the caller inserts its own \line
                    ' before it.
                    alertMessage = vbNewLine + vbNewLine + informationMessage + informationMessageRecipients
                End If
            End If

        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", , ex, , TS_tracking_ID)
        End Try

        Return alertMessage
    End Function

    ''' <summary>
    ''' Replaces the stored reply data: storedReplyRecips gets the item's resolved recipient
    ''' addresses, and storedReplyID gets the reply-to value from COMHelper.
    ''' </summary>
    Public Sub getReplyData(mailItem As Outlook.MailItem, Optional ByVal TS_tracking_ID As String = "")
        Try
            ' Clear empties the list object currently referenced before the variable is pointed at
            ' the new list, so any other holder of the old reference also sees it emptied.
            storedReplyRecips.Clear()
            storedReplyRecips = getReplyRecipients(mailItem, TS_tracking_ID)
            storedReplyID = COMHelper.GetReplyTo(mailItem, TS_tracking_ID)
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", , ex, , TS_tracking_ID)
        End Try

    End Sub

    ''' <summary>
    ''' Resolves each recipient that has an address entry to its lower-case address through
    ''' GetRecipientAddress. Recipients without an address entry, or whose address resolves empty,
    ''' are skipped. A failure on one recipient is logged and the rest are still read.
    ''' </summary>
    Private Function getReplyRecipients(mailItem As Outlook.MailItem, TS_tracking_ID As String) As List(Of String)
        Dim replyRecips As List(Of String) = New List(Of String)
        Dim recips As Outlook.Recipients = Nothing
        Dim recip As Outlook.Recipient = Nothing
        Dim recipAddress As String
        Try
            recips = mailItem.Recipients
            For recp1 As Integer = 1 To recips.Count
                Try
                    recip = recips(recp1)
                    If recip.AddressEntry IsNot Nothing Then
                        recipAddress = GetRecipientAddress(recip, TS_tracking_ID)
                        If (recipAddress <> String.Empty) Then
                            replyRecips.Add(recipAddress)
                        End If
                    End If
                Catch ex As Exception
                    createLogEntry(LogEntryType.Error, "recip_loop error", , ex, , TS_tracking_ID)
                Finally
                    If recip IsNot Nothing Then
                        Marshal.ReleaseComObject(recip)
                        recip = Nothing
                    End If
                End Try
            Next

        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "getReplyRecipients error", , ex, , TS_tracking_ID)
        Finally
            If recips IsNot Nothing Then
                Marshal.ReleaseComObject(recips)
                recips = Nothing
            End If
        End Try

        Return replyRecips
    End Function

    ''' <summary>
    ''' Builds the attachment list for the check. Attachments whose lower-cased property value
    ''' contains an image or .ics extension are skipped. Bytes for each remaining attachment come
    ''' from Outlook's cached copy or, failing that, from the attachment itself. When content
    ''' scanning is not enabled, is_enc is also set by a legacy test chosen from the file kind.
    ''' </summary>
    Private Function GetAttachmentData(item As Object, tsTrackingID As String) As List(Of ZenmeTroAPI.af.attachment)
        Dim attachmentList As New List(Of ZenmeTroAPI.af.attachment)
        Dim itemAttachments As Outlook.Attachments = Nothing
        Dim itemAttachment As Outlook.Attachment = Nothing
        Try
            ' The cache folder is looked up once per call and reused for every attachment.
            Dim cachedFolderPath As String = GetOutlookCachedFolderPath()
            itemAttachments = item.Attachments
            If itemAttachments.Count > 0 Then
                For i As Integer = 1 To itemAttachments.Count
                    Try
                        itemAttachment = itemAttachments(i)
                        Dim propertyAccessor As Outlook.PropertyAccessor = Nothing
                        Dim attachmentName As String = String.Empty
                        Try
                            propertyAccessor = itemAttachment.PropertyAccessor
                            ' The value is lower-cased so that the extension test below ignores
                            ' case. If the property is missing, the read throws and the name is
                            ' left empty.
                            attachmentName = propertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x3712001E").ToString().ToLower()
                            createLogEntry(LogEntryType.Debug, "attachment name", attachmentName, , , tsTrackingID)
                        Catch ex As Exception
                            attachmentName = String.Empty
                            createLogEntry(LogEntryType.Warning, "getting attachment error", , ex, , tsTrackingID)
                        Finally
                            If propertyAccessor IsNot Nothing Then
                                ObjectExtensions.ReleaseComObject(propertyAccessor)
                            End If
                        End Try
                        ' Contains is used rather than an ending test, so ".png" anywhere in the
                        ' value excludes the attachment. For example, "logo.png" is skipped, while
                        ' an empty value or "report.pdf" is kept.
                        Dim inlineExtensions() As String = {".jpg", ".png", ".jpeg", ".ics", ".bmp", ".tif", ".gif"}
                        If String.IsNullOrWhiteSpace(attachmentName) OrElse Not inlineExtensions.Any(Function(s) attachmentName.Contains(s)) Then
                            ' When the property value is empty, FileName and then DisplayName are
                            ' used, but only to locate the cached file; the staged attachment's
                            ' name always comes from FileName.
                            If String.IsNullOrWhiteSpace(attachmentName) Then
                                If Not String.IsNullOrWhiteSpace(itemAttachment.FileName) Then
                                    attachmentName = itemAttachment.FileName
                                ElseIf Not String.IsNullOrWhiteSpace(itemAttachment.DisplayName) Then
                                    attachmentName = itemAttachment.DisplayName
                                End If
                            End If
                            ' Bytes come from the cached file when one is found by name in the
                            ' cache folder, and otherwise from the attachment itself.
                            Dim attachmentBytes As Byte() = AttachmentScanning.GetBytesFromCachedFile(attachmentName, cachedFolderPath)
                            If attachmentBytes Is Nothing Then
                                attachmentBytes = AttachmentScanning.GetBytesFromAttachment(itemAttachment)
                            End If
                            ' Size is converted from bytes to megabytes by dividing by one
                            ' million, so 2,500,000 bytes gives 2.5. The extension is lower-cased,
                            ' and a new GUID identifies the attachment.
                            Dim newAttachment As New ZenmeTroAPI.af.attachment With {
                                .name = itemAttachment.FileName,
                                .extension = LCase(Path.GetExtension(itemAttachment.FileName)),
                                .size = CSng(itemAttachment.Size / 1000000.0),
                                .id = Guid.NewGuid().ToString(),
                                .bytes = attachmentBytes}
                            createLogEntry(LogEntryType.Debug, "Staging attachment for scanning", String.Format("{0}={1}", newAttachment.name, newAttachment.id))
                            If Not Settings.HasAttachmentContentScanning Then
                                createLogEntry(LogEntryType.Debug, "Running legacy attachment scanning")
                                Try
                                    If attachmentBytes IsNot Nothing Then
                                        Using attachmentStream As New MemoryStream(attachmentBytes, 0, attachmentBytes.Length)
                                            ' Compressed data in a file whose name matches none of
                                            ' Syncing.msFileTypes is tested as an encrypted zip;
                                            ' PDFs use the PDF password test; everything else uses
                                            ' the general test. Without bytes, is_enc keeps its
                                            ' default.
                                            If Not Syncing.msFileTypes.Any(Function(w) newAttachment.name.Contains(w)) AndAlso AttachmentScanning.IsCompressedData(attachmentStream) Then
                                                newAttachment.is_enc = AttachmentScanning.ZipUsesEncryption(attachmentStream)
                                            ElseIf newAttachment.extension = ".pdf" Then
                                                newAttachment.is_enc = AttachmentTest.isPasswordProtectedPDF(attachmentStream)
                                            Else
                                                newAttachment.is_enc = AttachmentTest.IsPasswordProtected(attachmentStream)
                                            End If
                                        End Using
                                    End If
                                Catch ex As Exception
                                    createLogEntry(LogEntryType.Binding, "error checking attachment encryption", , ex, , tsTrackingID)
                                    ' A failed encryption test reports the attachment as not
                                    ' encrypted, and the attachment is still added.
                                    newAttachment.is_enc = False
                                End Try
                            End If
                            attachmentList.Add(newAttachment)
                        End If
                    Catch ex As Exception
                        createLogEntry(LogEntryType.Error, "looping attachments", , ex, , tsTrackingID)
                    Finally
                        If itemAttachment IsNot Nothing Then
                            ' Released per attachment in Finally, so a failure on one attachment
                            ' does not keep its COM reference.
                            ObjectExtensions.ReleaseComObject(itemAttachment)
                        End If
                    End Try
                Next
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", , ex, , tsTrackingID)
        Finally
            If itemAttachments IsNot Nothing Then
                ObjectExtensions.ReleaseComObject(itemAttachments)
            End If
        End Try
        Return attachmentList
    End Function

    ''' <summary>
    ''' Runs the similarity search only when autocomplete data has been loaded; otherwise the
    ''' recipients' similar_addresses lists are left as they are.
    ''' </summary>
    Public Sub GetSimilar(ai_recipients As List(Of newRecipient), TS_tracking_ID As String)
        Try
            If hasAutoCompleteList AndAlso Autocomplete.autoCompleteAddressList IsNot Nothing Then
                createLogEntry(LogEntryType.Binding, "getting similar recipients", , , , TS_tracking_ID)
                GetSimilarRecipients(ai_recipients, TS_tracking_ID)
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", , ex, , TS_tracking_ID)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses how to fill the sender address. Online Exchange mode uses the Outlook object model
    ''' path, even when an RDOMail is supplied. Otherwise the RDO path is used when an RDOMail
    ''' exists, with the object model as the last resort. The display name is then taken from
    ''' GetSenderName.
    ''' </summary>
    Public Sub GetSenderDetails(ByVal item As Object, ByVal rdomail As RDOMail, ByRef checkEmailInput As checkEmailBus)
        Try
            If MAPIManager.RdoSession.ExchangeConnectionMode = rdoExchangeConnectionMode.olOnline Then
                GetSenderAddressDetails(item, checkEmailInput)
            ElseIf Not rdomail Is Nothing Then
                MultithreadedChecker.GetSenderDetails(rdomail, checkEmailInput)
            Else
                GetSenderAddressDetails(item, checkEmailInput)
            End If
            checkEmailInput.sender.name = GetSenderName(item, checkEmailInput.TS_tracking_ID)

        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "General error getting sender details", , ex, , checkEmailInput.TS_tracking_ID)
        End Try
    End Sub

    ''' <summary>
    ''' Fills sender.send_on_behalf_of and sender.address, lower-cased. With a current user from the
    ''' send account, or from the session when there is no account, only one source is tried: the
    ''' Exchange primary SMTP address for Exchange accounts or "EX" entries, otherwise the
    ''' recipient's Address. Without a current user, SenderEmailAddress and then three MAPI
    ''' properties are tried in order. The first value passing isEmailAddress wins; if none passes,
    ''' the last non-empty value read is stored anyway.
    ''' </summary>
    Public Sub GetSenderAddressDetails(ByVal item As Object, ByRef checkEmailInput As ZenmeTroAPI.af.checkEmailBus)
        Dim propertyAcc As Outlook.PropertyAccessor = Nothing
        Dim temp_sender_address As String = String.Empty
        Dim acc As Outlook.Account = Nothing
        Dim recip As Outlook.Recipient = Nothing
        Dim addressEnt As Outlook.AddressEntry = Nothing
        Dim exchUser As Outlook.ExchangeUser = Nothing
        Dim sessn As Outlook.NameSpace = Nothing
        Dim foundExchangeUser = False
        Dim sendOnBehalf_address As String = String.Empty
        Dim temp_sender_address2 As String = String.Empty
        Try
            propertyAcc = item.PropertyAccessor

            Try
                acc = item.SendUsingAccount
                If Not acc Is Nothing Then
                    ' CurrentUser is reached through late binding on Object. When the item has no
                    ' send account, the session's current user is used instead.
                    recip = CType(acc, Object).CurrentUser
                    addressEnt = recip.AddressEntry
                    exchUser = addressEnt.GetExchangeUser
                Else
                    sessn = AddinModule.CurrentInstance.OutlookApp.GetNamespace("MAPI")
                    recip = sessn.CurrentUser
                    addressEnt = recip.AddressEntry
                    exchUser = addressEnt.GetExchangeUser
                End If
            Catch ex As Exception
                createLogEntry(LogEntryType.Error, "Error getting exchUser", , ex, , checkEmailInput.TS_tracking_ID)
            Finally
                If Not sessn Is Nothing Then
                    ' The namespace is released as soon as its current user is obtained; recip,
                    ' addressEnt and exchUser stay in use and are released in the outer Finally.
                    Marshal.ReleaseComObject(sessn)
                    sessn = Nothing
                End If
            End Try

            Try
                ' The on-behalf value is read first and independently of the sender lookup. A
                ' value that fails isEmailAddress leaves send_on_behalf_of unchanged.
                sendOnBehalf_address = propertyAcc.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x0065001F").ToString
                If isEmailAddress(sendOnBehalf_address) Then
                    createLogEntry(LogEntryType.Debug, "Got sendOnBehalf_address", sendOnBehalf_address, , , checkEmailInput.TS_tracking_ID)
                    checkEmailInput.sender.send_on_behalf_of = LCase(sendOnBehalf_address)
                Else
                    createLogEntry(LogEntryType.Binding, "no sendOnBehalf_address", , , , checkEmailInput.TS_tracking_ID)
                End If
            Catch ex As Exception
                createLogEntry(LogEntryType.Error, "Error getting send_on_behalf", , ex, , checkEmailInput.TS_tracking_ID)
            End Try

            If Not recip Is Nothing Then
                Try
                    If Not acc Is Nothing AndAlso acc.AccountType = Outlook.OlAccountType.olExchange Then
                        foundExchangeUser = True
                    End If
                Catch ex As Exception
                End Try

                Try
                    If (Not addressEnt Is Nothing) AndAlso addressEnt.Type = "EX" Then
                        foundExchangeUser = True
                    End If
                Catch ex As Exception
                End Try

                ' Either test marks the sender as Exchange. Failed property reads in those tests
                ' are ignored and leave the flag as it was.
                If foundExchangeUser Then
                    Try
                        ' If GetExchangeUser returned Nothing, this read throws and the catch
                        ' clears the candidate. The property fallbacks further down are not tried
                        ' on this path.
                        temp_sender_address = exchUser.PrimarySmtpAddress
                        If Not String.IsNullOrEmpty(temp_sender_address) Then
                            ' temp_sender_address2 keeps the most recent non-empty value, valid or
                            ' not, for the fallback at the end.
                            temp_sender_address2 = temp_sender_address
                        End If
                        If isEmailAddress(temp_sender_address) Then
                            createLogEntry(LogEntryType.Binding, "Got exchUser.PrimarySmtpAddress", temp_sender_address, , , checkEmailInput.TS_tracking_ID)
                            checkEmailInput.sender.address = LCase(temp_sender_address)
                            ' Return still runs the Finally below, so the COM objects taken here
                            ' are released on this exit as well.
                            Return
                        Else
                            createLogEntry(LogEntryType.Binding, "exchUser.PrimarySmtpAddress not valid", temp_sender_address, , , checkEmailInput.TS_tracking_ID)
                            temp_sender_address = String.Empty
                        End If
                    Catch ex As Exception
                        temp_sender_address = String.Empty
                        createLogEntry(LogEntryType.Error, "exchUser.PrimarySmtpAddress", , ex, , checkEmailInput.TS_tracking_ID)
                    End Try
                Else
                    Try
                        temp_sender_address = recip.Address
                        If Not String.IsNullOrEmpty(temp_sender_address) Then
                            temp_sender_address2 = temp_sender_address
                        End If
                        If isEmailAddress(temp_sender_address) Then
                            createLogEntry(LogEntryType.Binding, "Got user.Address", temp_sender_address, , , checkEmailInput.TS_tracking_ID)
                            checkEmailInput.sender.address = LCase(temp_sender_address)
                            Return
                        Else
                            createLogEntry(LogEntryType.Binding, "user.Address not valid", temp_sender_address, , , checkEmailInput.TS_tracking_ID)
                            temp_sender_address = String.Empty
                        End If
                    Catch ex As Exception
                        temp_sender_address = String.Empty
                        createLogEntry(LogEntryType.Error, "user.Address", , ex, , checkEmailInput.TS_tracking_ID)
                    End Try
                End If

            Else
                ' Reached only when no current user was obtained. The sources below are tried in
                ' order, and the first valid address returns.
                createLogEntry(LogEntryType.Binding, "No CurrentUser for item.SendUsingAccount", , , , checkEmailInput.TS_tracking_ID)

                Try
                    temp_sender_address = item.SenderEmailAddress
                    If Not String.IsNullOrEmpty(temp_sender_address) Then
                        temp_sender_address2 = temp_sender_address
                    End If
                    If isEmailAddress(temp_sender_address) Then
                        createLogEntry(LogEntryType.Binding, "Got item.SenderEmailAddress", temp_sender_address, , , checkEmailInput.TS_tracking_ID)
                        checkEmailInput.sender.address = LCase(temp_sender_address)
                        Return
                    Else
                        createLogEntry(LogEntryType.Binding, "item.SenderEmailAddress not valid", temp_sender_address, , , checkEmailInput.TS_tracking_ID)
                        temp_sender_address = String.Empty
                    End If
                Catch ex As Exception
                    createLogEntry(LogEntryType.Error, "item.SenderEmailAddress", , ex, , checkEmailInput.TS_tracking_ID)
                    temp_sender_address = String.Empty
                End Try

                Try
                    temp_sender_address = propertyAcc.GetProperty("http://schemas.microsoft.com/mapi/id/{00062008-0000-0000-C000-000000000046}/8580001F")
                    If Not String.IsNullOrEmpty(temp_sender_address) Then
                        temp_sender_address2 = temp_sender_address
                    End If
                    If isEmailAddress(temp_sender_address) Then
                        createLogEntry(LogEntryType.Binding, "Got propertyAcc.GetProperty", temp_sender_address, , , checkEmailInput.TS_tracking_ID)
                        checkEmailInput.sender.address = LCase(temp_sender_address)
                        Return
                    Else
                        createLogEntry(LogEntryType.Binding, "propertyAcc.GetProperty not valid", temp_sender_address, , , checkEmailInput.TS_tracking_ID)
                        temp_sender_address = String.Empty
                    End If
                Catch ex As Exception
                    temp_sender_address = String.Empty
                End Try

                Try
                    temp_sender_address = propertyAcc.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x5D0A001F")
                    If Not String.IsNullOrEmpty(temp_sender_address) Then
                        temp_sender_address2 = temp_sender_address
                    End If
                    If isEmailAddress(temp_sender_address) Then
                        createLogEntry(LogEntryType.Binding, "Got propertyAcc.GetProperty", temp_sender_address, , , checkEmailInput.TS_tracking_ID)
                        checkEmailInput.sender.address = LCase(temp_sender_address)
                        Return
                    Else
                        createLogEntry(LogEntryType.Binding, "propertyAcc.GetProperty not valid", temp_sender_address, , , checkEmailInput.TS_tracking_ID)
                        temp_sender_address = String.Empty
                    End If
                Catch ex As Exception
                    temp_sender_address = String.Empty
                End Try

                Try
                    temp_sender_address = propertyAcc.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x5D0B001F")
                    If Not String.IsNullOrEmpty(temp_sender_address) Then
                        temp_sender_address2 = temp_sender_address
                    End If
                    If isEmailAddress(temp_sender_address) Then
                        createLogEntry(LogEntryType.Binding, "Got propertyAcc.GetProperty", temp_sender_address, , , checkEmailInput.TS_tracking_ID)
                        checkEmailInput.sender.address = LCase(temp_sender_address)
                        Return
                    Else
                        createLogEntry(LogEntryType.Binding, "propertyAcc.GetProperty not valid", temp_sender_address, , , checkEmailInput.TS_tracking_ID)
                        temp_sender_address = String.Empty
                    End If
                Catch ex As Exception
                    temp_sender_address = String.Empty
                End Try
            End If

            createLogEntry(LogEntryType.Debug, "no senderAddress", , , , checkEmailInput.TS_tracking_ID)
            ' Each failed source resets temp_sender_address, so this falls back to the last
            ' non-empty value seen. A lone value "user-name" is therefore stored as "user-name",
            ' and with no value the address becomes empty.
            If temp_sender_address = String.Empty AndAlso temp_sender_address2 <> String.Empty Then
                temp_sender_address = temp_sender_address2
                createLogEntry(LogEntryType.Debug, "setting senderAddress as temp_sender_address", temp_sender_address2, , , checkEmailInput.TS_tracking_ID)
            End If
            checkEmailInput.sender.address = LCase(temp_sender_address)
            Return

        Catch ex As Exception
            ' On an unexpected error, the address is set empty rather than left with an earlier
            ' value.
            checkEmailInput.sender.address = String.Empty
            createLogEntry(LogEntryType.Error, "General error getting senderAddress", , ex, , checkEmailInput.TS_tracking_ID)
            Return
        Finally
            If Not propertyAcc Is Nothing Then
                Marshal.ReleaseComObject(propertyAcc)
                propertyAcc = Nothing
            End If
            If Not exchUser Is Nothing Then
                Marshal.ReleaseComObject(exchUser)
                exchUser = Nothing
            End If
            If Not addressEnt Is Nothing Then
                Marshal.ReleaseComObject(addressEnt)
                addressEnt = Nothing
            End If
            If Not recip Is Nothing Then
                Marshal.ReleaseComObject(recip)
                recip = Nothing
            End If
            If Not acc Is Nothing Then
                Marshal.ReleaseComObject(acc)
                acc = Nothing
            End If
            If Not sessn Is Nothing Then
                Marshal.ReleaseComObject(sessn)
                sessn = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the sender's display name. Exchange accounts or "EX" entries use the Exchange user's
    ''' Name, and other senders use the current user's Name. When that is empty or unavailable, the
    ''' item's SenderName is used, and an empty string results if that fails too.
    ''' </summary>
    Public Function GetSenderName(item As Object, TS_tracking_ID As String) As String
        Dim propertyAcc As Outlook.PropertyAccessor = Nothing
        Dim temp_sender_name As String = String.Empty
        Dim acc As Outlook.Account = Nothing
        Dim recip As Outlook.Recipient = Nothing
        Dim addressEnt As Outlook.AddressEntry = Nothing
        Dim exchUser As Outlook.ExchangeUser = Nothing
        Dim foundExchangeUser = False

        Try
            propertyAcc = item.PropertyAccessor

            Try
                acc = item.SendUsingAccount
                ' With no send account, the late-bound CurrentUser call throws; the catch releases
                ' anything already obtained and leaves recip Nothing, so the name comes from
                ' item.SenderName.
                recip = CType(acc, Object).CurrentUser
                addressEnt = recip.AddressEntry
                exchUser = addressEnt.GetExchangeUser
            Catch ex As Exception
                If Not exchUser Is Nothing Then
                    Marshal.ReleaseComObject(exchUser)
                    exchUser = Nothing
                End If
                If Not addressEnt Is Nothing Then
                    Marshal.ReleaseComObject(addressEnt)
                    addressEnt = Nothing
                End If
                If Not recip Is Nothing Then
                    Marshal.ReleaseComObject(recip)
                    recip = Nothing
                End If
                If Not acc Is Nothing Then
                    Marshal.ReleaseComObject(acc)
                    acc = Nothing
                End If
            End Try

            If Not recip Is Nothing Then
                Try
                    If Not acc Is Nothing AndAlso acc.AccountType = Outlook.OlAccountType.olExchange Then
                        foundExchangeUser = True
                    End If
                Catch ex As Exception
                    createLogEntry(LogEntryType.Error, "acc.AccountType", , ex, , TS_tracking_ID)
                End Try

                Try
                    If (Not addressEnt Is Nothing) AndAlso addressEnt.Type = "EX" Then
                        foundExchangeUser = True
                    End If
                Catch ex As Exception
                End Try

                ' Unlike GetSenderAddressDetails, an empty or failed lookup here falls through to
                ' item.SenderName instead of ending the search.
                If foundExchangeUser Then
                    Try
                        temp_sender_name = exchUser.Name

                        If temp_sender_name <> String.Empty Then
                            Return temp_sender_name
                        End If
                    Catch ex As Exception
                        temp_sender_name = String.Empty
                        createLogEntry(LogEntryType.Error, "exchUser.Name", , ex, , TS_tracking_ID)
                    End Try
                Else
                    Try
                        temp_sender_name = recip.Name

                        If temp_sender_name <> String.Empty Then
                            Return temp_sender_name
                        End If
                    Catch ex As Exception
                        temp_sender_name = String.Empty
                        createLogEntry(LogEntryType.Error, "user.Name", , ex, , TS_tracking_ID)
                    End Try
                End If

            End If

            Try
                temp_sender_name = item.SenderName

                If Not temp_sender_name = String.Empty Then
                    Return temp_sender_name
                End If
            Catch ex As Exception
                createLogEntry(LogEntryType.Error, "item.SenderName", , ex, , TS_tracking_ID)
                temp_sender_name = String.Empty
            End Try

            Return temp_sender_name

        Catch ex As Exception
            Return temp_sender_name
        Finally
            If Not propertyAcc Is Nothing Then
                Marshal.ReleaseComObject(propertyAcc)
                propertyAcc = Nothing
            End If
            If Not exchUser Is Nothing Then
                Marshal.ReleaseComObject(exchUser)
                exchUser = Nothing
            End If
            If Not addressEnt Is Nothing Then
                Marshal.ReleaseComObject(addressEnt)
                addressEnt = Nothing
            End If
            If Not recip Is Nothing Then
                Marshal.ReleaseComObject(recip)
                recip = Nothing
            End If
            If Not acc Is Nothing Then
                Marshal.ReleaseComObject(acc)
                acc = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Runs only when the send was not cancelled. A signature is added when one is configured and
    ''' the check succeeded, or when it failed with SignOnCheckFailed set. On Exchange, a successful
    ''' check also stamps the item with named string properties marking it checked. When
    ''' do_upload_spreading is set, it also stamps an MD5 hash of the tenant. The flags are ByVal,
    ''' so the caller's values are not changed here.
    ''' </summary>
    Public Sub AddSignature(ByVal item As Object, ByVal cancel As Boolean, ByVal errorTrack As Boolean, ByVal checkEmailBus As checkEmailBus)
        Dim propertyAcc As Outlook.PropertyAccessor = Nothing
        Try
            If Not cancel Then
                'add signature
                If Not Settings.EmailSignature Is Nothing Then
                    If Not errorTrack OrElse (errorTrack AndAlso Settings.EmailSignature.SignOnCheckFailed) Then
                        Try
                            ' A signing error is logged on its own, so the Exchange stamping below
                            ' still runs.
                            AddZenbetraSignature(item)
                        Catch ex As Exception
                            createLogEntry(LogEntryType.Error, "Error attaching signature to end of email", , ex, , checkEmailBus.TS_tracking_ID)
                        End Try
                    End If
                End If


                If Settings.HasExchange Then
                    If Not errorTrack Then
                        propertyAcc = item.PropertyAccessor
                        ' The stamps are written only when errorTrack is False, so this method
                        ' does not mark an item whose check failed.
                        propertyAcc.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-ZenmeTroChecked", "true")
                        If do_upload_spreading Then
                            propertyAcc.SetProperty("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-ZenmeTroUpload", Hash.HashManager.ComputeHash(checkEmailBus.tenant, "MD5", Nothing))
                        End If

                    End If
                End If
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.Warning, "general error", , ex, , checkEmailBus.TS_tracking_ID)
        Finally
            If Not propertyAcc Is Nothing Then
                Marshal.ReleaseComObject(propertyAcc)
                propertyAcc = Nothing
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Resolves the item's recipients into two collections. ai_recipients holds one newRecipient
    ''' per resolved address. rb_recipients is keyed by address and carries To, CC, BCC and list
    ''' flags. With expandGroups, each distribution list is also expanded into its members.
    ''' recip_count is the raw Outlook count, so recipients skipped for a missing entry or empty
    ''' address are still counted.
    ''' </summary>
    Public Sub GetRecipients(ByRef mailItem As Object, ByRef checkEmailInput As checkEmailBus, ByRef timerStr As String, Optional ByVal expandGroups As Boolean = False)
        Dim ldapAddresses As New List(Of String)
        Dim recipient As newRecipient
        Dim dlMemberRecipient As rb_recipient
        Dim AD_rb_recipient As rb_recipient
        Dim temp_rb_recipient As rb_recipient
        Dim activeDirectoryAddresses As List(Of String)
        Dim addressEntry As Outlook.AddressEntry = Nothing
        Dim recips As Outlook.Recipients = Nothing
        Dim recip As Outlook.Recipient = Nothing
        Dim temp_name As String = String.Empty
        Dim temp_address As String = String.Empty
        Dim timer As New Stopwatch
        Dim timer2 As New Stopwatch
        Dim i As Integer = 0
        Dim isDL As Boolean = False
        createLogEntry(LogEntryType.Debug, "GetRecipients start", , , , checkEmailInput.TS_tracking_ID)
        Try
            recips = mailItem.Recipients
            timer.Start()
            checkEmailInput.recip_count = recips.Count
            For recp As Integer = 1 To recips.Count
                Try
                    isDL = False
                    recip = recips(recp)
                    ' A recipient without an address entry is logged and skipped entirely.
                    If Not recip.AddressEntry Is Nothing Then
                        recipient = New newRecipient()
                        AD_rb_recipient = New rb_recipient
                        recipient.address = GetRecipientAddress(recip, checkEmailInput.TS_tracking_ID)
                        ' The name is trimmed here; the address is already trimmed and lower-cased
                        ' by GetRecipientAddress.
                        recipient.name = Trim(recip.Name)
                        recipient.recipient_type = recip.Type
                        recipient.similar_addresses = New List(Of similarRecipient)
                        AD_rb_recipient.address = recipient.address
                        ' Sets the flag matching recip.Type; a type other than To, CC or BCC sets
                        ' none of them.
                        If recip.Type = Outlook.OlMailRecipientType.olTo Then
                            AD_rb_recipient.is_to = True
                        End If
                        If recip.Type = Outlook.OlMailRecipientType.olCC Then
                            AD_rb_recipient.is_cc = True
                        End If
                        If recip.Type = Outlook.OlMailRecipientType.olBCC Then
                            AD_rb_recipient.is_bcc = True
                        End If
                        createLogEntry(LogEntryType.Binding, "recipient", recipient.address, , , checkEmailInput.TS_tracking_ID)

                        ' A recipient that resolves to an empty address goes into neither
                        ' collection.
                        If Not recipient.address Is Nothing AndAlso Not recipient.address = String.Empty And Not recipient.address = Nothing Then

                            If Not checkEmailInput.ai_recipients.Contains(recipient) Then
                                checkEmailInput.ai_recipients.Add(recipient)
                                createLogEntry(LogEntryType.Binding, "added to newRecipients recipient", recipient.address, , , checkEmailInput.TS_tracking_ID)
                            End If
                            Try
                                ' Either the global or the private distribution list display type
                                ' marks a list, and a failed read counts as not a list. has_DL is
                                ' set even when groups are not expanded.
                                isDL = recip.DisplayType = Outlook.OlDisplayType.olDistList
                            Catch ex As Exception
                                isDL = False
                            End Try
                            Try
                                If (Not isDL) Then
                                    isDL = recip.DisplayType = Outlook.OlDisplayType.olPrivateDistList
                                End If
                            Catch ex As Exception
                                isDL = False
                            End Try
                            If isDL Then
                                checkEmailInput.has_DL = True
                            End If

                            If expandGroups Then
                                If (isDL) Then
                                    activeDirectoryAddresses = New List(Of String)

                                    ' A list already in rb_recipients gets its To, CC and BCC
                                    ' flags OR-ed with this occurrence and is_dl set. The merged
                                    ' entry is then written back under the same key.
                                    If (Not checkEmailInput.rb_recipients.ContainsKey(AD_rb_recipient.address)) Then
                                        AD_rb_recipient.is_dl = True
                                        checkEmailInput.rb_recipients.Add(AD_rb_recipient.address, AD_rb_recipient)
                                        createLogEntry(LogEntryType.Binding, "added to newRecipients recipient", AD_rb_recipient.address, , , checkEmailInput.TS_tracking_ID)
                                    Else
                                        temp_rb_recipient = checkEmailInput.rb_recipients(recipient.address)
                                        If AD_rb_recipient.is_to Then
                                            temp_rb_recipient.is_to = True
                                        End If
                                        If AD_rb_recipient.is_cc Then
                                            temp_rb_recipient.is_cc = True
                                        End If
                                        If AD_rb_recipient.is_bcc Then
                                            temp_rb_recipient.is_bcc = True
                                        End If
                                        temp_rb_recipient.is_dl = True
                                        checkEmailInput.rb_recipients(recipient.address) = temp_rb_recipient
                                        temp_rb_recipient = Nothing
                                    End If
                                    Try
                                        ' The LDAP lookup is tried first. An empty result or an
                                        ' exception switches to Outlook's own membership through
                                        ' GetDLUsers.
                                        activeDirectoryAddresses = ProcessLDAPAddresses(New LDAPHelper(), AD_rb_recipient.address, recipient.name).ToList()
                                        createLogEntry(LogEntryType.Info, "recpipients in DL group", activeDirectoryAddresses.Count)

                                        If activeDirectoryAddresses.Count = 0 Then
                                            'Using Outlook
                                            createLogEntry(LogEntryType.Debug, "0 results in AD, switching to Outlook's Data")
                                            GetDLUsers(recip, activeDirectoryAddresses, checkEmailInput.TS_tracking_ID)
                                        End If

                                    Catch ex As Exception
                                        GetDLUsers(recip, activeDirectoryAddresses, checkEmailInput.TS_tracking_ID)
                                    End Try
                                    ' Each member inherits the list's To, CC and BCC flags. When a
                                    ' member is already present, only those flags are OR-ed in, so
                                    ' in_dl and is_dl keep their first values. For example, an
                                    ' address sent directly in To and also through a CC list ends
                                    ' with is_to and is_cc True and in_dl False.
                                    For Each email As String In activeDirectoryAddresses
                                        dlMemberRecipient = New rb_recipient()
                                        dlMemberRecipient.address = email
                                        dlMemberRecipient.in_dl = True
                                        dlMemberRecipient.is_dl = False
                                        dlMemberRecipient.is_to = AD_rb_recipient.is_to
                                        dlMemberRecipient.is_cc = AD_rb_recipient.is_cc
                                        dlMemberRecipient.is_bcc = AD_rb_recipient.is_bcc
                                        If Not checkEmailInput.rb_recipients.ContainsKey(dlMemberRecipient.address) Then
                                            checkEmailInput.rb_recipients.Add(dlMemberRecipient.address, dlMemberRecipient)
                                            createLogEntry(LogEntryType.Binding, "added to newRecipients recipient", dlMemberRecipient.address, , , checkEmailInput.TS_tracking_ID)
                                        Else
                                            temp_rb_recipient = checkEmailInput.rb_recipients(dlMemberRecipient.address)
                                            If dlMemberRecipient.is_to Then
                                                temp_rb_recipient.is_to = True
                                            End If
                                            If dlMemberRecipient.is_cc Then
                                                temp_rb_recipient.is_cc = True
                                            End If
                                            If dlMemberRecipient.is_bcc Then
                                                temp_rb_recipient.is_bcc = True
                                            End If
                                            checkEmailInput.rb_recipients(dlMemberRecipient.address) = temp_rb_recipient
                                            temp_rb_recipient = Nothing
                                        End If
                                    Next

                                    ' Exit Try leaves through Finally and skips the merge below,
                                    ' because the list entry was already added or merged above.
                                    Exit Try
                                End If
                            End If
                            ' Plain recipients, and lists when expandGroups is False, are added or
                            ' merged here with the same OR rule for To, CC and BCC.
                            If (Not checkEmailInput.rb_recipients.ContainsKey(AD_rb_recipient.address)) Then
                                checkEmailInput.rb_recipients.Add(AD_rb_recipient.address, AD_rb_recipient)
                                createLogEntry(LogEntryType.Binding, "added to newRecipients recipient", AD_rb_recipient.address, , , checkEmailInput.TS_tracking_ID)
                            Else
                                temp_rb_recipient = checkEmailInput.rb_recipients(recipient.address)
                                If AD_rb_recipient.is_to Then
                                    temp_rb_recipient.is_to = True
                                End If
                                If AD_rb_recipient.is_cc Then
                                    temp_rb_recipient.is_cc = True
                                End If
                                If AD_rb_recipient.is_bcc Then
                                    temp_rb_recipient.is_bcc = True
                                End If
                                checkEmailInput.rb_recipients(recipient.address) = temp_rb_recipient
                                temp_rb_recipient = Nothing
                            End If
                        End If
                        recipient = Nothing
                        AD_rb_recipient = Nothing
                    Else
                        createLogEntry(LogEntryType.Warning, "Address entry nothing", , , , checkEmailInput.TS_tracking_ID)

                    End If
                Catch ex As Exception
                    createLogEntry(LogEntryType.Error, "recipient error", , ex, , checkEmailInput.TS_tracking_ID)
                Finally
                    ' Released per recipient in Finally, so each COM reference is freed before the
                    ' next index is read.
                    If Not recip Is Nothing Then
                        Marshal.ReleaseComObject(recip)
                        recip = Nothing
                    End If
                    If Not addressEntry Is Nothing Then
                        Marshal.ReleaseComObject(addressEntry)
                        addressEntry = Nothing
                    End If
                End Try
            Next
            timer.Stop()
            ' Appends a line such as "  loop through recipients: 12.5" plus a newline to the
            ' caller's timing report.
            timerStr &= "  loop through recipients: " & timer.Elapsed.TotalMilliseconds & vbNewLine
            timer.Reset()
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", , ex, , checkEmailInput.TS_tracking_ID)
        Finally
            If Not recips Is Nothing Then
                Marshal.ReleaseComObject(recips)
                recips = Nothing
            End If
            If Not recip Is Nothing Then
                Marshal.ReleaseComObject(recip)
                recip = Nothing
            End If
            If Not addressEntry Is Nothing Then
                Marshal.ReleaseComObject(addressEntry)
                addressEntry = Nothing
            End If
            recipient = Nothing
            timer = Nothing
            i = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Lower-cases each address returned by the helper. The Select is deferred, so the lower-casing
    ''' happens when the caller enumerates the result with ToList.
    ''' </summary>
    Public Function ProcessLDAPAddresses(helper As ILDAPHelper, address As String, name As String) As IEnumerable(Of String)
        Return helper.RetrieveEmailsFromAD(address, name).Select(Function(x) x.ToLower())
    End Function

    ''' <summary>
    ''' Signs the body in the format it is stored in. Plain text and HTML each use their own signer
    ''' and a regex passed along with the body. Rich text goes down the HTML path after the
    ''' signature image is attached. Other formats are logged and left unsigned.
    ''' </summary>
    Private Sub AddZenbetraSignature(mail As Object)
        createLogEntry(LogEntryType.Info, "Type of email detected for signing", [Enum].GetName(GetType(Outlook.OlBodyFormat), mail.BodyFormat))
        Select Case mail.BodyFormat
            Case Outlook.OlBodyFormat.olFormatPlain
                Dim signer = New PlainTextEmailSigner(Settings.EmailSignature)
                ' The pattern is an optional separator line of dashes or underscores, then a
                ' "From: " line followed on the next line by another "Word: " header. For example,
                ' a dashed separator line, then "From: A", then "Sent: ..." matches from the
                ' separator onward.
                Dim plainText_regex As New Regex(String.Format("({0})?{1}", "\s*(-+.*-+|_+)\s*", "(" & vbLf & "|^)From: .+" & vbLf & "([A-Z][a-z]+: )"))
                mail.Body = signer.SignEmail(mail.Body, plainText_regex)

            Case Outlook.OlBodyFormat.olFormatHTML, Outlook.OlBodyFormat.olFormatRichText
                ' The image is attached and the item saved before HTMLBody is read, so the signer
                ' receives the body as it stands after the save.
                AttachSignatureImage(mail)
                Dim signer = New HTMLEmailSigner(Settings.EmailSignature)
                ' Without a newline between the headers, "From: " and the next "Word: " header
                ' must fall on one text line; "From: A<br>Sent: " in the HTML source matches.
                Dim signature_regex As New Regex("(" & vbLf & "|^)From: .+([A-Z][a-z]+: )")
                mail.HTMLBody = signer.SignEmail(mail.HTMLBody, signature_regex)

            Case Else
                createLogEntry(LogEntryType.Error, "Email Type Not supported")

        End Select
    End Sub

    ''' <summary>
    ''' Adds the signature image only if the file exists. The attachment is named "zenbetraicon",
    ''' and the item is saved so the attachment is stored before the caller rewrites the body.
    ''' </summary>
    Private Sub AttachSignatureImage(mailItem As Object)
        ' Declared without a type, so the attachment and its PropertyAccessor are used through
        ' late binding.
        Dim signatureAttachment = Nothing
        If File.Exists(SignatureImagePath) Then
            Try
                signatureAttachment = mailItem.Attachments.Add(SignatureImagePath, rdoAttachmentType.olEmbeddedItem, , "zenbetraicon")
                signatureAttachment.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x3712001F", "zenbetraicon")
                mailItem.save()
                createLogEntry(LogEntryType.Binding, "Successfully attached image to email for signature")
            Catch ex As Exception
                createLogEntry(LogEntryType.Error, "Could not attach item", , ex)
            Finally
                If signatureAttachment IsNot Nothing Then
                    Marshal.ReleaseComObject(signatureAttachment)
                End If

            End Try
        Else
            createLogEntry(LogEntryType.Debug, "Signature image not found", SignatureImagePath)
        End If
    End Sub

    ''' <summary>
    ''' Fills recipients with the list's members through GetSMTPAddresses, creating the list if the
    ''' caller passed Nothing. GetSMTPAddresses releases the address entry it is given, so that
    ''' entry must not be used after this call.
    ''' </summary>
    Public Sub GetDLUsers(recipient As Outlook.Recipient, ByRef recipients As List(Of String), TS_tracking_ID As String)
        Try
            If recipients Is Nothing Then
                recipients = New List(Of String)
            End If
            GetSMTPAddresses(recipient.AddressEntry, recipients, TS_tracking_ID)
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", , ex, , TS_tracking_ID)
        End Try
    End Sub

    ''' <summary>
    ''' Converts milliseconds to Integer through the ByRef Long parameter. A Double argument is
    ''' rounded when widened to Long, so 1200.6 becomes 1201. A value beyond the Integer range
    ''' overflows, and the method returns -1.
    ''' </summary>
    Public Function SetTime(ByRef time As Long) As Integer
        Dim time_int As Integer = -1
        Try
            time_int = time
        Catch ex As Exception
            time_int = -1
        End Try
        Return time_int
    End Function

    ''' <summary>
    ''' Recursively adds SMTP addresses for an address entry. An Exchange or remote Exchange user
    ''' adds its primary address, lower-cased and trimmed when it contains "@"; other values are
    ''' added unchanged. Exchange or Outlook distribution lists recurse into each member, so nested
    ''' lists are flattened into one list. Duplicates are skipped with a case-sensitive Contains,
    ''' and the entry passed in is released in Finally.
    ''' </summary>
    Public Sub GetSMTPAddresses(ByVal addressEntry As Outlook.AddressEntry, ByRef recipients As List(Of String), TS_tracking_ID As String)
        Dim exchUser As Outlook.ExchangeUser = Nothing
        Dim addressEntry2 As Outlook.AddressEntry = Nothing
        Dim addressEntrys As Outlook.AddressEntries = Nothing
        Try
            If addressEntry.AddressEntryUserType = Outlook.OlAddressEntryUserType.olExchangeUserAddressEntry Or
                    addressEntry.AddressEntryUserType = Outlook.OlAddressEntryUserType.olExchangeRemoteUserAddressEntry Then

                exchUser = addressEntry.GetExchangeUser
                Dim tempEmail As String = exchUser.PrimarySmtpAddress

                If tempEmail.Contains("@") Then
                    tempEmail = Trim(LCase(tempEmail))
                End If
                If Not recipients.Contains(tempEmail) Then
                    recipients.Add(tempEmail)
                End If
                If Not exchUser Is Nothing Then
                    Marshal.ReleaseComObject(exchUser)
                    exchUser = Nothing
                End If
            End If

            If addressEntry.AddressEntryUserType = Outlook.OlAddressEntryUserType.olExchangeDistributionListAddressEntry Then

                ' An Exchange list's members come from GetExchangeDistributionList, while an
                ' Outlook list exposes Members directly on the entry.
                addressEntrys = addressEntry.GetExchangeDistributionList.Members
                For a As Integer = 1 To addressEntrys.Count

                    addressEntry2 = addressEntrys(a)
                    GetSMTPAddresses(addressEntry2, recipients, TS_tracking_ID)
                    If Not addressEntry2 Is Nothing Then
                        Marshal.ReleaseComObject(addressEntry2)
                        addressEntry2 = Nothing
                    End If
                Next
            End If

            If addressEntry.AddressEntryUserType = Outlook.OlAddressEntryUserType.olOutlookDistributionListAddressEntry Then

                addressEntrys = addressEntry.Members
                For app_i As Integer = 1 To addressEntrys.Count
                    addressEntry2 = addressEntrys(app_i)
                    GetSMTPAddresses(addressEntry2, recipients, TS_tracking_ID)
                    If Not addressEntry2 Is Nothing Then
                        Marshal.ReleaseComObject(addressEntry2)
                        addressEntry2 = Nothing
                    End If
                Next
            End If

        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", , ex, , TS_tracking_ID)
        Finally
            If Not addressEntry2 Is Nothing Then
                Marshal.ReleaseComObject(addressEntry2)
                addressEntry2 = Nothing
            End If
            If Not addressEntrys Is Nothing Then
                Marshal.ReleaseComObject(addressEntrys)
                addressEntrys = Nothing
            End If
            If Not addressEntry Is Nothing Then
                Marshal.ReleaseComObject(addressEntry)
                addressEntry = Nothing
            End If
            If Not exchUser Is Nothing Then
                Marshal.ReleaseComObject(exchUser)
                exchUser = Nothing
            End If
            If Not addressEntry2 Is Nothing Then
                Marshal.ReleaseComObject(addressEntry2)
                addressEntry2 = addressEntry2
            End If

        End Try
    End Sub

    ''' <summary>
    ''' For each new recipient, matches every autocomplete entry by prefixes of up to six
    ''' characters. The recipient's address is compared with the entry's address or name, and
    ''' separately the recipient's name with the entry's name or address. An entry matching at
    ''' length j goes into buckets 0 to j-1, so bucket k holds entries sharing at least k+1
    ''' characters. Buckets are then sorted, and the nearest candidates are copied into
    ''' similar_addresses.
    ''' </summary>
    Public Sub GetSimilarRecipients(ByRef newRecipients As List(Of newRecipient), TS_tracking_ID As String)
        Dim new_address_part As String
        Dim alist_address_part As String
        Dim alist_name_part As String
        Dim new_name_part As String
        Dim Matched As Boolean = False
        Dim similarRecipients() As List(Of similarRecipient2)
        Dim similarReipientNames() As List(Of similarRecipient2)
        Dim i As Integer
        Dim j As Integer

        Try

            For i = 0 To newRecipients.Count - 1
                ' ReDim with upper bound 5 gives six buckets, indexes 0 to 5, created fresh for
                ' each recipient.
                ReDim similarRecipients(5)
                ReDim similarReipientNames(5)
                Try
                    Matched = False

                    For Each autoCompleteEntry In Autocomplete.autoCompleteAddressList
                        Dim likeAddress As similarRecipient2 = New similarRecipient2
                        likeAddress.ad = autoCompleteEntry.Value.address
                        likeAddress.na = autoCompleteEntry.Value.name
                        likeAddress.w = autoCompleteEntry.Value.sim_weight
                        likeAddress.date_added = autoCompleteEntry.Value.date_added

                        ' Tries the longest prefix first and stops at the first length that
                        ' matches, so aml records the longest shared prefix. Substring is clamped
                        ' to the string length, so a short value is compared whole. For example,
                        ' address "alice@x" against "alicia@y" fails at 6 and 5, matches at 4, and
                        ' is added to buckets 3 down to 0.
                        For j = 6 To 1 Step -1
                            new_address_part = LCase(newRecipients(i).address.Substring(0, Math.Min(j, newRecipients(i).address.Length)))
                            alist_address_part = LCase(autoCompleteEntry.Value.address.Substring(0, Math.Min(j, autoCompleteEntry.Value.address.Length)))
                            alist_name_part = LCase(autoCompleteEntry.Value.name.Substring(0, Math.Min(j, autoCompleteEntry.Value.name.Length)))
                            If new_address_part = alist_address_part OrElse new_address_part = alist_name_part Then

                                ' The recipient's own weight comes from the first entry whose full
                                ' address equals it, ignoring case. Equal addresses always share
                                ' their first six characters, so this match is found in the j = 6
                                ' pass.
                                If Matched = False AndAlso j = 6 AndAlso LCase(newRecipients(i).address) = LCase(autoCompleteEntry.Value.address) Then
                                    newRecipients(i).weight = autoCompleteEntry.Value.sim_weight
                                    Matched = True
                                End If
                                likeAddress.aml = j
                                For k As Integer = j - 1 To 0 Step -1
                                    If similarRecipients(k) Is Nothing Then
                                        similarRecipients(k) = New List(Of similarRecipient2)
                                    End If
                                    If Not similarRecipients(k).Contains(likeAddress) Then
                                        similarRecipients(k).Add(likeAddress)
                                    End If
                                Next
                                Exit For
                            End If
                        Next

                        ' Applies the same scheme to the recipient's name and records the longest
                        ' shared prefix in nml.
                        For j = 6 To 1 Step -1
                            new_name_part = LCase(newRecipients(i).name.Substring(0, Math.Min(j, newRecipients(i).name.Length)))
                            alist_address_part = LCase(autoCompleteEntry.Value.address.Substring(0, Math.Min(j, autoCompleteEntry.Value.address.Length)))
                            alist_name_part = LCase(autoCompleteEntry.Value.name.Substring(0, Math.Min(j, autoCompleteEntry.Value.name.Length)))
                            If new_name_part = alist_name_part OrElse new_name_part = alist_address_part Then

                                likeAddress.nml = j
                                For k As Integer = j - 1 To 0 Step -1
                                    If similarReipientNames(k) Is Nothing Then
                                        similarReipientNames(k) = New List(Of similarRecipient2)
                                    End If
                                    If Not similarReipientNames(k).Contains(likeAddress) Then
                                        similarReipientNames(k).Add(likeAddress)
                                    End If
                                Next
                                Exit For
                            End If
                        Next
                    Next
                    ' Sorting each bucket by weight, then by address, gives a fixed order around
                    ' the recipient's own position before the window is extracted.
                    SortSimilarRecipientArrays(similarRecipients, TS_tracking_ID)

                    SortSimilarRecipientArrays(similarReipientNames, TS_tracking_ID)
                    ' Settings.AutoCompleteRange sets how many neighbours on each side of the
                    ' recipient's position are copied.
                    ExtractSimilarRecipients(newRecipients(i), similarRecipients, Settings.AutoCompleteRange, TS_tracking_ID)
                    ExtractSimilarRecipients(newRecipients(i), similarReipientNames, Settings.AutoCompleteRange, TS_tracking_ID)
                Catch ex As Exception
                    createLogEntry(LogEntryType.Error, "Error inside looping", , ex, , TS_tracking_ID)
                Finally
                    similarRecipients = Nothing
                    similarReipientNames = Nothing

                End Try
            Next
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", , ex, , TS_tracking_ID)
        End Try

    End Sub

    ''' <summary>
    ''' Sorts each non-empty bucket by w descending and breaks ties by ad ascending. For example,
    ''' weights 5, 9, 9 with addresses c, b, a give a(9), b(9), c(5). Buckets that are Nothing stay
    ''' Nothing.
    ''' </summary>
    Public Sub SortSimilarRecipientArrays(ByRef autoCompleteLists() As List(Of similarRecipient2), TS_tracking_ID As String)
        Try
            For i As Integer = LBound(autoCompleteLists) To UBound(autoCompleteLists)
                Try
                    If Not autoCompleteLists(i) Is Nothing Then
                        autoCompleteLists(i) = autoCompleteLists(i).OrderByDescending(Function(x) x.w).ThenBy(Function(x) x.ad).ToList
                    End If

                Catch ex As Exception
                    createLogEntry(LogEntryType.Error, "in loop error", , ex, , TS_tracking_ID)
                End Try
            Next
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", , ex, , TS_tracking_ID)
        End Try
    End Sub

    ''' <summary>
    ''' Copies a window of entries around the recipient's own address, from buckets 1 to 5, into
    ''' similar_addresses, skipping addresses already present. Bucket 0, which holds every
    ''' single-character match, is not read. The window spans range entries on each side of the
    ''' recipient's position, clamped to the bucket's bounds.
    ''' </summary>
    Public Sub ExtractSimilarRecipients(ByRef newRecipient As newRecipient, ByRef autoCompleteLists() As List(Of similarRecipient2), range As Integer, TS_tracking_ID As String)
        Dim recip_index As Integer
        Dim new_index As Integer
        Dim new_range As Integer
        Dim recip_address As String = String.Empty
        Try
            recip_address = newRecipient.address
            For i As Integer = LBound(autoCompleteLists) + 1 To UBound(autoCompleteLists)
                Try
                    If Not autoCompleteLists(i) Is Nothing Then
                        recip_index = 11
                        'find index of the exact match
                        recip_index = autoCompleteLists(i).FindIndex(Function(value) value.ad = recip_address)
                        ' FindIndex returns -1 when the address is absent; with range 2 that gives
                        ' indexes 0 to 1. A match at index 3 gives indexes 1 to 5, clamped to
                        ' Count - 1.
                        new_index = Math.Max(0, recip_index - range)
                        new_range = Math.Min(recip_index + range, autoCompleteLists(i).Count - 1)
                        ' Only a recipient found among the first ten positions of a bucket, or not
                        ' found at all, produces similar entries from that bucket.
                        If (recip_index < 10) Then
                            For a As Integer = new_index To new_range
                                Dim simRecip As similarRecipient = Nothing
                                Try
                                    simRecip = New similarRecipient
                                    simRecip.address = autoCompleteLists(i).Item(a).ad
                                    simRecip.address_match_length = autoCompleteLists(i).Item(a).aml
                                    simRecip.name = autoCompleteLists(i).Item(a).na
                                    simRecip.name_match_length = autoCompleteLists(i).Item(a).nml
                                    simRecip.weight = autoCompleteLists(i).Item(a).w
                                    simRecip.date_added = autoCompleteLists(i).Item(a).date_added
                                    ' Checked by address, so an entry reached through several
                                    ' buckets is added once, with the match lengths recorded in
                                    ' the first bucket that supplied it.
                                    If Not newRecipient.similar_addresses.Any(Function(myObject) myObject.address = simRecip.address) Then
                                        newRecipient.similar_addresses.Add(simRecip)
                                        createLogEntry(LogEntryType.Binding, "Adding a similar recipient", compressStringUpload(JsonConvert.SerializeObject(simRecip)), , , TS_tracking_ID)
                                    End If
                                Catch ex As Exception
                                    createLogEntry(LogEntryType.Error, "Error adding similar recip", , ex, , TS_tracking_ID)
                                Finally
                                    simRecip = Nothing
                                End Try
                            Next
                        End If
                    End If
                Catch ex As Exception
                    createLogEntry(LogEntryType.Error, "in loop error", , ex, , TS_tracking_ID)
                End Try
            Next
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", , ex, , TS_tracking_ID)
        End Try
    End Sub
    ''' <summary>
    ''' Records this send's recipients in the autocomplete list, keyed by address. An existing
    ''' address gets 8192 added to sim_weight, so 100 becomes 8292. A new address is added with
    ''' sim_weight 8192 and the current UTC time. update_autocomplete runs once after all recipients
    ''' are processed.
    ''' </summary>
    Public Sub UpdateList(newRecipients As List(Of newRecipient), TS_tracking_ID As String)
        Dim addressField As AutocompleteItem
        Dim new_weight As Integer

        Try
            For Each recipientItem In newRecipients
                addressField = Nothing
                If Autocomplete.autoCompleteAddressList.ContainsKey(recipientItem.address) Then
                    addressField = Autocomplete.autoCompleteAddressList.Item(recipientItem.address)
                    new_weight = Autocomplete.autoCompleteAddressList.Item(recipientItem.address).sim_weight + 8192
                    addressField.sim_weight = new_weight
                    ' The updated item is written back under the same key, so the dictionary holds
                    ' the new weight.
                    Autocomplete.autoCompleteAddressList.Item(recipientItem.address) = addressField
                    createLogEntry(LogEntryType.Info, $"Updating existing autocomplete address member, Address: {addressField.address}, weight: {addressField.weight}, sim_weight: {addressField.sim_weight}", , , , TS_tracking_ID)

                Else
                    addressField.address = recipientItem.address
                    addressField.name = recipientItem.name
                    addressField.sim_weight = 8192
                    addressField.date_added = DateTime.UtcNow
                    Autocomplete.autoCompleteAddressList.Add(recipientItem.address, addressField)
                    createLogEntry(LogEntryType.Info, $"Adding new autocomplete address member, Address: {addressField.address}, weight: {addressField.weight}, sim_weight: {addressField.sim_weight}", , , , TS_tracking_ID)

                End If
                addressField = Nothing
            Next

            update_autocomplete()

        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", , ex, , TS_tracking_ID)
        Finally
            addressField = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Resolves a recipient to a trimmed, lower-cased address by trying sources in order and
    ''' returning the first one containing "@". A recipient whose property below is not "EX" tries
    ''' its PR_EMAIL_ADDRESS, then Address, then the address entry's PR_EMAIL_ADDRESS. An "EX"
    ''' recipient tries its PR_SMTP_ADDRESS, the Exchange user's primary address, the entry's
    ''' PR_SMTP_ADDRESS, and finally the proxy addresses. An empty string means no source gave an
    ''' address.
    ''' </summary>
    Public Function GetRecipientAddress(recip As Outlook.Recipient, TS_tracking_ID As String) As String
        Dim temp_address As String = String.Empty
        Dim exchange_add As String = String.Empty
        Dim theAddressEntry As Outlook.AddressEntry = Nothing
        Dim propertyAccessor As Outlook.PropertyAccessor = Nothing
        Dim exchUser As Outlook.ExchangeUser = Nothing
        Dim time As New Stopwatch
        'GET INTERNAL ADDRESS FOR exchange recipients
        Try
            time.Start()
            Try
                propertyAccessor = recip.PropertyAccessor
            Catch ex As Exception
                propertyAccessor = Nothing
            End Try
            time.Stop()
            createLogEntry(LogEntryType.Binding, "recip.PropertyAccessor", time.ElapsedMilliseconds, , , TS_tracking_ID)
            time.Reset()
            ' If the recipient's PropertyAccessor could not be obtained, this call throws and the
            ' outer Catch returns an empty string.
            If (propertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x3002001F") <> "EX") Then
                createLogEntry(LogEntryType.Binding, "Non-exchange recipient", , , , TS_tracking_ID)
                time.Start()
                Try
                    temp_address = propertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x3003001F")
                Catch ex As Exception
                    temp_address = String.Empty
                End Try
                Try
                    ' A value without "@" releases the accessor and falls through; the
                    ' address-entry step below sets up its own accessor.
                    If temp_address.Contains("@") Then
                        If Not propertyAccessor Is Nothing Then
                            Marshal.ReleaseComObject(propertyAccessor)
                            propertyAccessor = Nothing
                        End If
                        Return Trim(LCase(temp_address))
                    Else
                        If Not propertyAccessor Is Nothing Then
                            Marshal.ReleaseComObject(propertyAccessor)
                            propertyAccessor = Nothing
                        End If
                    End If
                Catch ex As Exception
                    exchange_add = String.Empty
                End Try
                time.Stop()
                createLogEntry(LogEntryType.Binding, "PR_EMAIL_ADDRESS", time.ElapsedMilliseconds, , , TS_tracking_ID)
                time.Reset()

                time.Start()

                Try
                    temp_address = recip.Address
                Catch ex As Exception
                    temp_address = String.Empty
                End Try
                Try
                    If Not temp_address Is Nothing AndAlso temp_address.Contains("@") Then
                        Return Trim(LCase(temp_address))
                    End If
                Catch ex As Exception
                    temp_address = String.Empty
                End Try
                time.Stop()
                createLogEntry(LogEntryType.Binding, "recip.Address", time.ElapsedMilliseconds, , , TS_tracking_ID)
                time.Reset()
                time.Start()
                Try
                    theAddressEntry = recip.AddressEntry
                    propertyAccessor = theAddressEntry.PropertyAccessor
                    temp_address = propertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x3003001F")
                Catch ex As Exception
                    temp_address = String.Empty
                    createLogEntry(LogEntryType.Error, "addrEnt PR_EMAIL_ADDRESS", , ex, , TS_tracking_ID)
                End Try
                Try
                    If temp_address.Contains("@") Then
                        If Not propertyAccessor Is Nothing Then
                            Marshal.ReleaseComObject(propertyAccessor)
                            propertyAccessor = Nothing
                        End If
                        If Not theAddressEntry Is Nothing Then
                            Marshal.ReleaseComObject(theAddressEntry)
                            theAddressEntry = Nothing
                        End If
                        Return Trim(LCase(temp_address))
                    Else
                        If Not propertyAccessor Is Nothing Then
                            Marshal.ReleaseComObject(propertyAccessor)
                            propertyAccessor = Nothing
                        End If
                        If Not theAddressEntry Is Nothing Then
                            Marshal.ReleaseComObject(theAddressEntry)
                            theAddressEntry = Nothing
                        End If
                    End If
                Catch ex As Exception
                End Try
                time.Stop()
                createLogEntry(LogEntryType.Binding, "addrEnt PR_EMAIL_ADDRESS", time.ElapsedMilliseconds, , , TS_tracking_ID)
                time.Reset()
            Else
                createLogEntry(LogEntryType.Binding, "Exchange recipient", , , , TS_tracking_ID)

                'GET SMTP ADDRESS for exchange recipients 
                time.Start()
                Try
                    exchange_add = propertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x39FE001E")
                Catch ex As Exception
                    exchange_add = String.Empty
                End Try
                Try
                    If exchange_add.Contains("@") Then
                        If Not propertyAccessor Is Nothing Then
                            Marshal.ReleaseComObject(propertyAccessor)
                            propertyAccessor = Nothing
                        End If
                        Return Trim(LCase(exchange_add))
                    Else
                        If Not propertyAccessor Is Nothing Then
                            Marshal.ReleaseComObject(propertyAccessor)
                            propertyAccessor = Nothing
                        End If
                    End If
                Catch ex As Exception
                    exchange_add = String.Empty
                End Try
                time.Stop()
                createLogEntry(LogEntryType.Binding, "PR_SMTP_ADDRESS", time.ElapsedMilliseconds, , , TS_tracking_ID)
                time.Reset()

                'GET SMTP ADDRESS BY OPENING ADDRESS ENTRY (NUCLEAR OPTION)
                time.Start()
                Try
                    theAddressEntry = recip.AddressEntry
                    ' theAddressEntry is kept when this step finds no address, because the next
                    ' step reads its PropertyAccessor.
                    exchUser = theAddressEntry.GetExchangeUser
                    exchange_add = exchUser.PrimarySmtpAddress
                Catch ex As Exception
                    exchange_add = String.Empty
                End Try
                Try
                    If exchange_add.Contains("@") Then
                        If Not exchUser Is Nothing Then
                            Marshal.ReleaseComObject(exchUser)
                            exchUser = Nothing
                        End If
                        If Not theAddressEntry Is Nothing Then
                            Marshal.ReleaseComObject(theAddressEntry)
                            theAddressEntry = Nothing
                        End If
                        Return Trim(LCase(exchange_add))
                    Else
                        If Not exchUser Is Nothing Then
                            Marshal.ReleaseComObject(exchUser)
                            exchUser = Nothing
                        End If
                    End If
                Catch ex As Exception
                    exchange_add = String.Empty
                End Try
                time.Stop()
                createLogEntry(LogEntryType.Binding, "exchUser.PrimarySmtpAddress", time.ElapsedMilliseconds, , , TS_tracking_ID)
                time.Reset()

                time.Start()
                Try
                    ' This step releases theAddressEntry on failure but keeps propertyAccessor for
                    ' the proxy address search that follows.
                    propertyAccessor = theAddressEntry.PropertyAccessor
                    exchange_add = propertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x39FE001E")
                Catch ex As Exception
                    exchange_add = String.Empty
                End Try
                Try
                    If exchange_add.Contains("@") Then
                        If Not propertyAccessor Is Nothing Then
                            Marshal.ReleaseComObject(propertyAccessor)
                            propertyAccessor = Nothing
                        End If
                        If Not theAddressEntry Is Nothing Then
                            Marshal.ReleaseComObject(theAddressEntry)
                            theAddressEntry = Nothing
                        End If
                        Return Trim(LCase(exchange_add))
                    Else
                        If Not theAddressEntry Is Nothing Then
                            Marshal.ReleaseComObject(theAddressEntry)
                            theAddressEntry = Nothing
                        End If
                    End If
                Catch ex As Exception
                    exchange_add = String.Empty
                End Try
                time.Stop()
                createLogEntry(LogEntryType.Binding, "PR_SMTP_ADDRESS", time.ElapsedMilliseconds, , , TS_tracking_ID)
                time.Reset()

                time.Start()
                Try
                    Dim ProxyAddresses() As Object = propertyAccessor.GetProperty(
                            "http://schemas.microsoft.com/mapi/proptag/0x800F101E")
                    ' Contains is case-sensitive, so only entries with an upper-case "SMTP:"
                    ' prefix qualify. For example, "smtp:alias@x" is skipped, and "SMTP:main@x"
                    ' returns "main@x".
                    For Each Address As String In ProxyAddresses
                        If Address.Contains("SMTP:") And Address.Contains("@") Then
                            Dim strTemp As String = Replace(Address, "SMTP:", String.Empty).Trim
                            If Not propertyAccessor Is Nothing Then
                                Marshal.ReleaseComObject(propertyAccessor)
                                propertyAccessor = Nothing
                            End If
                            Return LCase(strTemp)
                        End If
                    Next
                Catch ex As Exception
                    createLogEntry(LogEntryType.Error, "recip.AddressEntry.PropertyAccessor.GetProperty(PR_EMS_AB_PROXY_ADDRESSES)", , ex, , TS_tracking_ID)
                Finally
                    If Not propertyAccessor Is Nothing Then
                        Marshal.ReleaseComObject(propertyAccessor)
                        propertyAccessor = Nothing
                    End If
                End Try
                time.Stop()
                createLogEntry(LogEntryType.Binding, "PR_EMS_AB_PROXY_ADDRESSES", time.ElapsedMilliseconds, , , TS_tracking_ID)
                time.Reset()
            End If
            ' Reached when no source produced an address; the Finally releases any COM objects
            ' still held.
            Return String.Empty

        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", , ex, , TS_tracking_ID)
            Return String.Empty
        Finally
            If Not propertyAccessor Is Nothing Then
                Marshal.ReleaseComObject(propertyAccessor)
                propertyAccessor = Nothing
            End If

            If Not exchUser Is Nothing Then
                Marshal.ReleaseComObject(exchUser)
                exchUser = Nothing
            End If
            If Not theAddressEntry Is Nothing Then
                Marshal.ReleaseComObject(theAddressEntry)
                theAddressEntry = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Shows the AddressSelect dialog for the group's tick_recipients and returns whether the user
    ''' gave a non-empty response. An empty response means the recipients were not confirmed.
    ''' </summary>
    Public Function user_confirmed_recipients(response As API_CheckEmailOutputResponse, TS_tracking_ID As String) As Boolean
        Dim tickRecips As AddressSelect
        Dim return_res As Boolean = True
        Try
            ' log_id.Value needs a log id to be present. If it is absent or the dialog fails, the
            ' Catch returns the initial True, and the caller proceeds as if the recipients were
            ' confirmed.
            tickRecips = New AddressSelect(response.tick_recipients, response.log_id.Value, response.product, UserName, 1)
            tickRecips.ShowDialog(COMHelper.GetParentWin32Window)
            createLogEntry(LogEntryType.Debug, "tickRecips.userResponse", tickRecips.userResponse, , , TS_tracking_ID)
            If tickRecips.userResponse = String.Empty Then
                return_res = False
            Else
                return_res = True
            End If

            Return return_res
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "general error", , ex, , TS_tracking_ID)
            Return return_res
        End Try
    End Function

End Module
