' Evaluates synced mail rules against an email and wraps the Foundation parsers used to scan its
' body and subject. The scanning helpers call the ElveNix parsers and, on any exception, log it
' and return an empty placeholder result instead of throwing. checkExpandDL reads a JSON rule
' download and reports whether some applicable rule carries a recipient-related trigger.
' checkRules2 walks the rules and filters each one through the recipient threshold, distribution
' list, keyword and missing-email triggers. For each rule that stays relevant, it appends a
' ruleCheck to the shared result object, and check_email_missing acts as its last filter.
Imports System.Text.RegularExpressions

Imports Newtonsoft.Json

Imports Zenbetra.Common.Logging
Imports ElveNix.IO
Imports eml = ZenmeTro.ZenmeTroAPI.af
Partial Public Module ZenmeTroAPI


    Partial Public Class af
#Region "Foundation"

        ''' <summary>
        ''' Builds a fresh BodyParser from syncData on each call and returns its result. Any
        ''' exception from construction or parsing is logged and replaced by an empty placeholder
        ''' body, so scanning failures do not reach the caller.
        ''' </summary>
        Private Function ScanBodyWithFoundation(syncData As SyncData, emailBody As Body) As ParsedBody

            Dim parsedBody As ParsedBody = Nothing

            Try
                Dim bodyParser = New ElveNix.BodyParser(syncData)
                parsedBody = bodyParser.Parse(emailBody)
            Catch globalexception As Exception
                createLogEntry(LogEntryType.ERROR_MSG, "Exception on Foundation Email Body Scanning in the Add-in", "", globalexception, "", "")
                ' The fallback has an empty ExtractedData list and an empty Id, so code that
                ' iterates the extracted data sees nothing rather than a null list.
                parsedBody = GenerateBodyDataOnUnexpectedFoundationEvent()
            End Try

            Return parsedBody

        End Function
        ''' <summary>
        ''' Mirrors ScanBodyWithFoundation for the subject: a new SubjectParser per call, with
        ''' logging and an empty placeholder on any exception.
        ''' </summary>
        Private Function ScanSubjectWithFoundation(syncData As SyncData, emailSubject As Subject) As ParsedSubject

            Dim parsedSubject As ParsedSubject = Nothing

            Try
                Dim subjectParser = New ElveNix.SubjectParser(syncData)
                parsedSubject = subjectParser.Parse(emailSubject)
            Catch globalexception As Exception
                createLogEntry(LogEntryType.ERROR_MSG, "Exception on Foundation Email Subject Scanning in the Add-in", "", globalexception, "", "")
                parsedSubject = GenerateSubjectDataOnUnexpectedFoundationEvent()
            End Try

            Return parsedSubject

        End Function
        ''' <summary>
        ''' Builds one placeholder ParsedAttachment per input attachment. Each copies the id, name
        ''' and encryption flag, leaves both extensions and all collections empty, and is stamped
        ''' with the given foundation code. A Nothing list yields an empty list, not Nothing.
        ''' </summary>
        Private Function GenerateDataOnUnexpectedFoundationEvent(attachments As List(Of attachment), foundationEvent As FoundationCode) As List(Of ParsedAttachment)

            Dim parsedAttachments As New List(Of ParsedAttachment)()

            If attachments IsNot Nothing Then
                For Each extractedAttachment As attachment In attachments

                    ' Size is the attachment's size multiplied by 1,000,000, so a size of 2
                    ' becomes 2,000,000.
                    Dim parsedAttachment As New ParsedAttachment()

                    'attachment ID
                    parsedAttachment.Id = extractedAttachment.id

                    'name
                    parsedAttachment.Name = extractedAttachment.name

                    'size (in bytes)
                    parsedAttachment.SizeInBytes = extractedAttachment.size * 1000000

                    'determine whether the attachment is encrypted
                    parsedAttachment.IsEncrypted = extractedAttachment.is_enc

                    'suggested extension
                    parsedAttachment.SuggestedExtension = String.Empty

                    'identified extension
                    parsedAttachment.IdentifiedExtension = String.Empty

                    'meta data
                    parsedAttachment.MetaData = New List(Of MetaData)

                    'extracted data
                    parsedAttachment.ExtractedData = New List(Of ExtractedDataBase)

                    'children
                    parsedAttachment.Children = New List(Of ParsedAttachment)

                    'attachment property FCode
                    parsedAttachment.FoundationCode = foundationEvent

                    ' Output order follows the input list, one entry per attachment, so results
                    ' can be paired with inputs by position or by Id.
                    parsedAttachments.Add(parsedAttachment)

                Next
            End If


            Return parsedAttachments

        End Function
        ''' <summary>
        ''' Creates the empty body result used when body scanning throws: no extracted data and an
        ''' empty Id.
        ''' </summary>
        Private Function GenerateBodyDataOnUnexpectedFoundationEvent() As ParsedBody

            Dim parsedBody As New ParsedBody()

            'extracted data
            parsedBody.ExtractedData = New List(Of ExtractedDataBase)

            parsedBody.Id = String.Empty

            Return parsedBody

        End Function
        ''' <summary>
        ''' Subject counterpart of the body placeholder, with the same empty list and empty Id.
        ''' </summary>
        Private Function GenerateSubjectDataOnUnexpectedFoundationEvent() As ParsedSubject

            Dim parsedSubject As New ParsedSubject()

            'extracted data
            parsedSubject.ExtractedData = New List(Of ExtractedDataBase)

            parsedSubject.Id = String.Empty

            Return parsedSubject

        End Function
#End Region

        ''' <summary>
        ''' Narrows a Long to Integer. Values outside the Integer range make CInt throw an overflow,
        ''' which is caught and reported as -1, so 3,000,000,000 gives -1 while 42 gives 42. time is
        ''' passed ByRef but never changed.
        ''' </summary>
        Function setTime(ByRef time As Long) As Integer


            Dim value As Integer = -1

            Try
                value = CInt(time)
            Catch ex As Exception
                value = -1
            End Try

            Return value


        End Function

        ''' <summary>
        ''' Returns True at the first rule update that passes the email type and attachment filters
        ''' and has a recipients, num_recipients or dl_present trigger activated. It returns False
        ''' for a null or empty string, a nonzero synccode, no rule ids, or no passing update. Any
        ''' exception, including malformed JSON, is rethrown wrapped with the message "checkExpandDL
        ''' Error".
        ''' </summary>
        Function checkExpandDL(API_SyncrulesDownloadString As String, checkEmailInput As eml.checkEmailBus) As Boolean

            Dim API_SyncrulesDownload As New eml.API_RuleSyncOutputUser

            Dim useRule As Boolean = True

            Dim hasAttachment As Boolean = False

            Try

                If API_SyncrulesDownloadString IsNot Nothing Then
                    If (API_SyncrulesDownloadString <> String.Empty) Then
                        ' synccode 0 is the only value treated as a usable download; any other
                        ' value falls through to False.
                        API_SyncrulesDownload = JsonConvert.DeserializeObject(Of eml.API_RuleSyncOutputUser)(API_SyncrulesDownloadString)
                        If API_SyncrulesDownload.synccode = 0 Then

                            If API_SyncrulesDownload.rule_ids IsNot Nothing Then
                                If API_SyncrulesDownload.rule_ids.Count > 0 Then
                                    ' useRule is reset at the start of each update, so a rejection
                                    ' from one update never carries over to the next.
                                    For i = 0 To API_SyncrulesDownload.rule_updates.Count - 1
                                        useRule = True
                                        ' Updates flagged skip_dl are excluded from this check
                                        ' entirely.
                                        If API_SyncrulesDownload.rule_updates.Item(i).skip_dl = True Then
                                            useRule = False
                                        End If
                                        If useRule = True Then
                                            If API_SyncrulesDownload.rule_updates(i).triggers.email_type.activated = True Then

                                                ' Only the four listed type strings are checked; any
                                                ' other emailType leaves useRule unchanged, so the
                                                ' rule still applies.
                                                Select Case checkEmailInput.emailType

                                                    Case "new_email"
                                                        If (API_SyncrulesDownload.rule_updates.Item(i).triggers.email_type.new_email = False) Then
                                                            useRule = False
                                                        End If
                                                    Case "reply"
                                                        If (API_SyncrulesDownload.rule_updates.Item(i).triggers.email_type.reply = False) Then
                                                            useRule = False
                                                        End If
                                                    Case "reply_all"
                                                        If (API_SyncrulesDownload.rule_updates.Item(i).triggers.email_type.reply_all = False) Then
                                                            useRule = False
                                                        End If
                                                    Case "forward"
                                                        If (API_SyncrulesDownload.rule_updates.Item(i).triggers.email_type.forward = False) Then
                                                            useRule = False
                                                        End If
                                                End Select

                                            End If

                                        End If
                                        ' hasAttachment depends only on the email, so it is the
                                        ' same for every update in the loop.
                                        hasAttachment = checkEmailInput.emailAttachments.Count > 0
                                        'Check attachments, size and has attached triggers
                                        '_______________________________________________________________

                                        If useRule = True Then
                                            ' An activated has_attachment trigger requires at
                                            ' least one attachment.
                                            If (API_SyncrulesDownload.rule_updates.Item(i).triggers.has_attachment.activated = True) AndAlso (hasAttachment = False) Then
                                                useRule = False
                                            End If
                                        End If

                                        If useRule = True Then
                                            ' An activated no_attachment trigger is the reverse:
                                            ' any attachment drops the rule.
                                            If (API_SyncrulesDownload.rule_updates.Item(i).triggers.no_attachment.activated = True) Then
                                                If hasAttachment = True Then
                                                    useRule = False
                                                End If
                                            End If
                                        End If

                                        If useRule = True Then
                                            ' The count filter needs strictly more attachments
                                            ' than the limit: with limit 3, three attachments drop
                                            ' the rule and four keep it. With no attachments this
                                            ' filter is skipped, so it never removes a rule on its
                                            ' own.
                                            If (API_SyncrulesDownload.rule_updates.Item(i).triggers.num_attachments.activated = True) AndAlso (hasAttachment = True) Then
                                                If (checkEmailInput.emailAttachments.Count) <= (API_SyncrulesDownload.rule_updates.Item(i).triggers.num_attachments.limit) Then
                                                    useRule = False
                                                End If
                                            End If
                                        End If


                                        If useRule = True Then
                                            ' Same strict comparison on attachmentTotalSize: a
                                            ' total equal to the limit drops the rule.
                                            If (API_SyncrulesDownload.rule_updates.Item(i).triggers.size_attachments.activated = True) AndAlso (hasAttachment = True) Then
                                                If (checkEmailInput.attachmentTotalSize) <= (API_SyncrulesDownload.rule_updates.Item(i).triggers.size_attachments.limit) Then
                                                    useRule = False
                                                End If
                                            End If
                                        End If

                                        ' Only a surviving rule with one of these three
                                        ' recipient-related triggers produces True; a surviving
                                        ' rule without them lets the loop move on.
                                        If API_SyncrulesDownload.rule_updates.Item(i).triggers.recipients.activated = True And useRule = True Then Return True
                                        If API_SyncrulesDownload.rule_updates.Item(i).triggers.num_recipients.activated = True And useRule = True Then Return True
                                        If API_SyncrulesDownload.rule_updates.Item(i).triggers.dl_present.activated = True And useRule = True Then Return True

                                    Next
                                End If
                            End If

                        End If
                    End If
                End If
                ' Reached when no update returned True, including every early-exit case above.
                Return False

            Catch ex As Exception
                Throw New Exception("checkExpandDL Error", ex)
            End Try

        End Function


        ''' <summary>
        ''' Decides each rule's relevance against the email. rulesActivated is only ever set to True
        ''' here, never reset, so its starting value comes from the caller. A relevant rule adds its
        ''' ruleCheck to tempReturn.rules, at most once per rule_id, and every rule's is_relevant
        ''' flag is written back into rules.
        ''' </summary>
        Private Sub checkRules2(ByRef tempReturn As eml.API_CheckEmailInput_JSON,
                                ByRef rules As List(Of eml.API_rules),
                                ByRef rulesActivated As Boolean,
                                ByRef keywordListstr As String,
                                ByRef InStrkeywordListstr As String,
                                ByRef wildcardKeywordListstr As String,
                                emailType As String,
                                ByRef recip_count As Integer,
                                ByRef emailRecipients As Dictionary(Of String, eml.rb_recipient),
                                emailHasAttachment As Boolean,
                                attachmentsTotalSize As Single,
                                emailAttachments As List(Of eml.attachment),
                                ByRef extensionTracker As List(Of eml.extensionTrack),
                                ByRef emailBodyCurrent As String,
                                ByRef emailBodyOld As String,
                                ByRef emailSubject As String,
                                ByRef attachmentNames As String,
                                username As String,
                                has_DL As Boolean,
                                Optional ByRef attachmentData As eml.attachmentCheck = Nothing)
            Try
                Dim isMatch As Boolean
                Dim currentkeyword As String = String.Empty

                Dim temp_rule As New eml.API_rules
                Dim tempRuleReturn As eml.ruleCheck
                Dim noKeywordRec As Boolean = True


                For i = 0 To rules.Count - 1

                    temp_rule = rules.Item(i)
                    tempRuleReturn = New eml.ruleCheck
                    noKeywordRec = True
                    ' Each rule starts relevant, and every check below can only clear that flag.
                    temp_rule.is_relevant = True
                    tempRuleReturn.rule_id = temp_rule.rule_id
                    createLogEntry(LogEntryType.DEBUG, String.Format("- looping through rule {0}", rules.Item(i).rule_id), "", Nothing, "", "")
                    ' The While runs at most once. It works as a block that any check can leave
                    ' early with Exit While, and the unconditional Exit While at its end prevents
                    ' a second pass.
                    While temp_rule.is_relevant = True
                        createLogEntry(LogEntryType.DEBUG, String.Format("- before threshold check, recipients_limit: {0}, recipients: {1}", temp_rule.triggers.num_recipients.limit, emailRecipients.Count), "", Nothing, "", "")
                        If temp_rule.triggers.num_recipients.activated = True Then
                            ' With skip_dl, the caller's recip_count is compared to the limit;
                            ' otherwise only recipients whose is_dl is False are counted. Example:
                            ' with limit 5, four plain addresses and two lists count as 4, so the
                            ' rule is dropped.
                            If temp_rule.skip_dl = True Then
                                If recip_count < temp_rule.triggers.num_recipients.limit Then
                                    createLogEntry(LogEntryType.DEBUG, "- Zenmetro threshold, not relevant", "", Nothing, "", "")
                                    temp_rule.is_relevant = False
                                    Exit While
                                End If
                            ElseIf emailRecipients.Where(Function(x) x.Value.is_dl = False).Select(Function(x) x.Key).ToList().Count < temp_rule.triggers.num_recipients.limit Then
                                createLogEntry(LogEntryType.DEBUG, "- Zenmetro threshold, not relevant", "", Nothing, "", "")
                                temp_rule.is_relevant = False
                                Exit While
                            End If
                        End If
                        If temp_rule.triggers.dl_present.activated = True Then
                            ' The dl_present trigger makes relevance equal has_DL, so an email
                            ' without a distribution list drops the rule.
                            temp_rule.is_relevant = has_DL
                            If has_DL = False Then
                                createLogEntry(LogEntryType.DEBUG, "- Check has_DL, not relevant", "", Nothing, "", "")
                                Exit While
                            End If
                        End If

                        If temp_rule.triggers.keywords.activated = True Then
                            ' mustContain and mustNotContain are set once per rule and passed
                            ' ByRef to rb_regex_search. They are read after each keyword to decide
                            ' the All and None modes.
                            Dim mustContain As Boolean = True, mustNotContain As Boolean = True


                            Dim keywordFound As Boolean = False
                            createLogEntry(LogEntryType.DEBUG, String.Format("-  emailSubject: {0}", emailSubject), "", Nothing, "", "")
                            For Each keyword In temp_rule.triggers.keywords.keywords

                                keywordFound = True
                                noKeywordRec = False
                                isMatch = False
                                currentkeyword = String.Empty


                                ' A keyword containing "regex_" has that text removed and is used
                                ' as a raw pattern. isMatch = True marks it so the word-boundary
                                ' wrapping below is skipped.
                                If keyword.Contains("regex_") Then
                                    'Regex Keyword
                                    'Remove "regex_" and leave the regexp unchanged
                                    currentkeyword = keyword.Replace("regex_", String.Empty)
                                    keyword = currentkeyword
                                    isMatch = True
                                Else
                                    ' Wildcard example: "inv*.pdf" becomes "inv7j1bfc4.pdf", is
                                    ' escaped to "inv7j1bfc4\.pdf", then becomes "inv\S+\.pdf".
                                    ' The * then matches one or more non-space characters while
                                    ' the dot stays literal.
                                    If keyword.Contains("*") Then
                                        'Wildcard Keyword
                                        'escape all characters using! This is required to protect the . characters in keywords
                                        'This will also prevent the success of keywords using intentional regexp special characters, but thats low ROI

                                        'change the * to a random string
                                        currentkeyword = keyword.Replace("*", "7j1bfc4")
                                        'escape all characters (including the *, but thats randomised so no effect)
                                        currentkeyword = Regex.Escape(currentkeyword)
                                        'Return the * symbol
                                        currentkeyword = currentkeyword.Replace("7j1bfc4", "\S+")
                                    Else
                                        ' Plain keywords are escaped so characters such as . or +
                                        ' match literally.
                                        currentkeyword = Regex.Escape(keyword)
                                    End If
                                End If

                                ' word boundary (separate word)
                                If isMatch = False AndAlso isAlphaNumeric(Left(keyword, 1)) AndAlso isAlphaNumeric(Right(keyword, 1)) Then
                                    ' Applies when search_substring is off and isAlphaNumeric
                                    ' accepts the keyword's first and last characters. The pattern
                                    ' is wrapped so it matches only at a word boundary or next to
                                    ' a digit or underscore: "tax" becomes
                                    ' "((\b|[0-9_])tax(\b|[0-9_]))", which matches "tax" and
                                    ' "tax2023" but not "taxes".
                                    If Not temp_rule.triggers.keywords.search_substring Then currentkeyword = "((\b|[0-9_])" & currentkeyword & "(\b|[0-9_]))"
                                End If

                                ' Receives both the built pattern and the keyword, the current and
                                ' old body, the subject and the attachment names, with the two
                                ' flags and isMatch passed by reference.
                                rb_regex_search(tempRuleReturn, temp_rule.triggers.keywords, currentkeyword, keyword, emailBodyCurrent, emailBodyOld, emailSubject, attachmentNames, mustContain, mustNotContain, isMatch, attachmentData)

                                ' "All Keywords" stops at the first keyword that leaves
                                ' mustContain False, and "None Of Keywords" stops at the first
                                ' that leaves mustNotContain False. "Any Keywords" is decided
                                ' after the loop.
                                Select Case temp_rule.triggers.keywords.keywords_type
                                    Case "All Keywords" 'All Match
                                        If mustContain = False Then
                                            temp_rule.is_relevant = False
                                            Exit For
                                        End If
                                    Case "None Of Keywords" 'None Match
                                        If mustNotContain = False Then
                                            temp_rule.is_relevant = False
                                            Exit For
                                        End If

                                End Select
                            Next
                            ' For "Any Keywords", the rule survives only if
                            ' tempRuleReturn.keywords holds at least one entry after the loop.
                            If temp_rule.triggers.keywords.keywords_type = "Any Keywords" Then
                                If tempRuleReturn.keywords.Count = 0 Then
                                    temp_rule.is_relevant = False
                                    Exit While
                                End If
                            End If

                            ' keywordFound stays False only when the activated trigger has an
                            ' empty keyword list, which drops the rule.
                            If keywordFound = False Then
                                temp_rule.is_relevant = False
                                Exit While
                            End If

                        End If

                        ' Runs even after an All or None keyword failure, because Exit For leaves
                        ' only the keyword loop; check_email_missing can only clear relevance,
                        ' never restore it.
                        check_email_missing(temp_rule, tempRuleReturn, emailRecipients)

                        If temp_rule.is_relevant = False Then
                            Exit While
                        End If
                        createLogEntry(LogEntryType.DEBUG, "- rule is relevant, exit while", "", Nothing, "", "")
                        Exit While
                    End While
                    createLogEntry(LogEntryType.DEBUG, String.Format("- rule {0}, relevant: {1}", temp_rule.rule_id, temp_rule.is_relevant), "", Nothing, "", "")

                    If temp_rule.is_relevant = True Then
                        rulesActivated = True
                        'Add rule to the result without the keywords
                        createLogEntry(LogEntryType.DEBUG, String.Format("- noKeywordRec {0}", noKeywordRec), "", Nothing, "", "")


                        ' Skips a rule_id already present in tempReturn.rules, so repeated ids or
                        ' repeated calls with the same result object add one entry.
                        If tempReturn.rules.FindIndex(Function(x) x.rule_id = temp_rule.rule_id) < 0 Then
                            createLogEntry(LogEntryType.DEBUG, String.Format("- rule is relevant: {0}", temp_rule.rule_id), "", Nothing, "", "")
                            tempReturn.rules.Add(tempRuleReturn)
                            createLogEntry(LogEntryType.DEBUG, String.Format("- added rule: {0}", temp_rule.rule_id), "", Nothing, "", "")
                        End If

                    End If
                    ' Writes the rule, with its final is_relevant, back into the list so the
                    ' caller sees each rule's outcome.
                    rules.Item(i) = temp_rule
                    tempRuleReturn = Nothing
                Next
            Catch exception As Exception

                ' Rethrows the exception unchanged, keeping its original stack trace.
                Throw
            End Try


        End Sub

        ''' <summary>
        ''' Clears relevance unless at least one listed address is absent from the enabled recipient
        ''' fields. Each absent address is added once to tempRuleReturn.emails_missing.
        ''' </summary>
        Private Sub check_email_missing(ByRef temp_rule As eml.API_rules,
                                        ByRef tempRuleReturn As eml.ruleCheck,
                                        ByRef emailRecipients As Dictionary(Of String, eml.rb_recipient))

            If temp_rule.triggers.email_missing.activated = True Then
                Dim tempResult As Boolean = False
                ' An address counts as present only if it is a dictionary key and its entry is
                ' flagged in a field whose search option is on. Example: with search_to only, a in
                ' To and b in Cc, b is recorded as missing and the rule stays relevant.
                For Each parameterItem In temp_rule.triggers.email_missing.emails_to_search
                    tempResult = False
                    If emailRecipients.ContainsKey(parameterItem) Then
                        If temp_rule.triggers.email_missing.search_to = True Then
                            If emailRecipients.Item(parameterItem).is_to Then
                                tempResult = True
                            End If
                        End If
                        If temp_rule.triggers.email_missing.search_cc = True Then
                            If emailRecipients.Item(parameterItem).is_cc Then
                                tempResult = True
                            End If
                        End If
                        If temp_rule.triggers.email_missing.search_bcc = True Then
                            If emailRecipients.Item(parameterItem).is_bcc Then
                                tempResult = True
                            End If
                        End If
                    End If
                    If tempResult = False Then
                        If tempRuleReturn.emails_missing.Contains(parameterItem) = False Then
                            tempRuleReturn.emails_missing.Add(parameterItem)
                        End If
                    End If

                Next
                ' The count covers the whole emails_missing list on tempRuleReturn, so the rule
                ' stays relevant whenever that list holds any address.
                If tempRuleReturn.emails_missing.Count = 0 Then temp_rule.is_relevant = False
            End If

        End Sub


    End Class
End Module
