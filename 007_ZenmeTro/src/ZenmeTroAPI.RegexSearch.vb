' Searches one pattern across the parts of an email chosen by the keyword's search flags: the
' current body, the older chain text, the subject, the attachment names and each attachment's
' content. Every hit becomes a keywordInput in tempRuleReturn.keywords, tagged with where it was
' found. In regex mode, each distinct matched text is recorded, and GenerateMatchCountDictionary
' keeps a running per-pattern tally of occurrences in tempRuleReturn.regex_match. In plain mode,
' only the configured keyword is recorded, once per area. The two ByRef track flags are then
' narrowed so that callers can combine the outcome of many calls.
Option Strict Off
Option Explicit On

Imports Zenbetra.Common.Logging
Imports Microsoft.Office.Interop
Imports System.Collections.Generic
Imports System.Reflection
Imports Microsoft.VisualBasic.FileIO
Imports System.DirectoryServices.AccountManagement
Imports System.Text.RegularExpressions

Partial Public Module ZenmeTroAPI
    Partial Public Class af
        'regex will search for more than one match, group it here
        Private Sub rb_regex_search(ByRef tempRuleReturn As ruleCheck, ByRef tempKeywordData As keywordData, ByVal regexStr As String, ByVal keyword As String, ByRef emailBodyCurrent As String, ByRef emailBodyOld As String, ByRef emailSubject As String, ByRef attachmentNames As String, ByRef allKeywordTrack As Boolean, ByRef noKeywordTrack As Boolean, ByVal isRegex As Boolean, Optional ByRef attachmentData As attachmentCheck = Nothing)

            Dim singleRes, rs2, rs3, rs4, rs5, rs1 As Object
            Dim regex_key As keywordInput = Nothing
            Dim added_something As Boolean = False
            Dim rx1 As System.Text.RegularExpressions.Regex = Nothing
            Dim uniqueRegexList As Dictionary(Of String, Integer)
            ' IgnoreCase with CultureInvariant makes matching case-blind without culture-specific
            ' casing rules, so a pattern "abc" also matches "ABC" in any of the searched texts.
            Dim regexFlags As System.Text.RegularExpressions.RegexOptions = System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.CultureInvariant
            Try
                ' An invalid pattern throws here and jumps straight to the outer Catch, so no area
                ' is searched and neither track flag is changed.
                rx1 = New System.Text.RegularExpressions.Regex(regexStr, regexFlags)
                ' Counts are keyed by "regex_" plus the raw pattern text, so every call with the
                ' same pattern keeps adding to one shared tally instead of starting again.
                If tempRuleReturn.regex_match.ContainsKey("regex_" & regexStr) Then
                    uniqueRegexList = tempRuleReturn.regex_match.Item("regex_" & regexStr)
                Else
                    uniqueRegexList = New Dictionary(Of String, Integer)
                End If
                'current body
                Try
                    ' The current body is searched for both composed and chain searches, because a
                    ' chain search covers the current text as well as the older one.
                    If tempKeywordData.search_composed OrElse tempKeywordData.search_chain Then 'for current, need to search in body or chain

                        If isRegex Then
                            ' Matches returns a MatchCollection held in an Object, and Option
                            ' Strict Off lets the count and item accesses below bind late.
                            rs1 = rx1.Matches(emailBodyCurrent)
                            If rs1.count > 0 Then
                                ' This both returns the distinct normalized match texts for this
                                ' area and adds each occurrence to the shared counts in
                                ' uniqueRegexList.
                                Dim resStr = GenerateMatchCountDictionary(uniqueRegexList, rs1)

                                ' One entry is added per distinct text, so a body "Foo foo BAR"
                                ' searched with \w+ adds "foo" and "bar", while the counts become
                                ' foo 2 and bar 1.
                                For Each singleRes In resStr
                                    regex_key = New keywordInput
                                    regex_key.keyword = singleRes
                                    regex_key.location = "in_current_email"
                                    tempRuleReturn.keywords.Add(regex_key)
                                    regex_key = Nothing
                                    createLogEntry(LogEntryType.Debug, String.Format("- added current: {0}", singleRes), "", Nothing, "", "")
                                Next
                                resStr = Nothing
                                added_something = True
                            End If
                        ElseIf rx1.IsMatch(emailBodyCurrent) Then
                            regex_key = New keywordInput
                            regex_key.keyword = keyword
                            regex_key.location = "in_current_email"
                            tempRuleReturn.keywords.Add(regex_key)

                            createLogEntry(LogEntryType.Debug, String.Format("- added current: {0}", keyword), "", Nothing, "", "")
                            regex_key = Nothing
                            added_something = True
                        End If
                    End If
                Catch ex As Exception
                    createLogEntry(LogEntryType.Exception, "Error in regex body", "", ex, "", "")
                End Try

                'chain body
                Try
                    ' The older text is searched only for chain searches, so a pattern found in
                    ' both bodies gives two separate entries, one "in_current_email" and one
                    ' "in_old_email".
                    If tempKeywordData.search_chain Then 'for chain, need to search in chain
                        'old email body
                        If isRegex Then
                            rs2 = rx1.Matches(emailBodyOld)
                            If rs2.count > 0 Then
                                Dim resStr = GenerateMatchCountDictionary(uniqueRegexList, rs2)

                                For Each singleRes In resStr
                                    regex_key = New keywordInput
                                    regex_key.keyword = singleRes
                                    regex_key.location = "in_old_email"
                                    tempRuleReturn.keywords.Add(regex_key)
                                    regex_key = Nothing
                                    createLogEntry(LogEntryType.Debug, String.Format("- added old: {0}", singleRes), "", Nothing, "", "")
                                Next
                                added_something = True
                                resStr = Nothing
                            End If
                        ElseIf rx1.IsMatch(emailBodyOld) Then
                            regex_key = New keywordInput
                            regex_key.keyword = keyword
                            regex_key.location = "in_old_email"
                            tempRuleReturn.keywords.Add(regex_key)
                            createLogEntry(LogEntryType.Debug, String.Format("- added old: {0}", keyword), "", Nothing, "", "")
                            regex_key = Nothing
                            added_something = True
                        End If
                    End If
                Catch ex As Exception
                    createLogEntry(LogEntryType.Exception, "Error in regex chain", "", ex, "", "")
                End Try

                'subject
                Try
                    ' The subject is searched independently of the body flags, and its hits are
                    ' tagged "in_subject".
                    If tempKeywordData.search_subject Then 'for subject, need to search in subject
                        If isRegex Then
                            rs3 = rx1.Matches(emailSubject)
                            If rs3.count > 0 Then
                                Dim resStr = GenerateMatchCountDictionary(uniqueRegexList, rs3)

                                For Each singleRes In resStr
                                    regex_key = New keywordInput
                                    regex_key.keyword = singleRes
                                    regex_key.location = "in_subject"
                                    tempRuleReturn.keywords.Add(regex_key)
                                    regex_key = Nothing
                                    createLogEntry(LogEntryType.Debug, String.Format("- added subject: {0}", singleRes), "", Nothing, "", "")
                                Next
                                added_something = True
                                resStr = Nothing
                            End If
                        ElseIf rx1.IsMatch(emailSubject) Then
                            regex_key = New keywordInput
                            regex_key.keyword = keyword
                            regex_key.location = "in_subject"
                            tempRuleReturn.keywords.Add(regex_key)
                            createLogEntry(LogEntryType.Debug, String.Format("- added subject: {0}", keyword), "", Nothing, "", "")
                            regex_key = Nothing
                            added_something = True
                        End If
                    End If
                Catch ex As Exception
                    createLogEntry(LogEntryType.Exception, "Error in regex subject", "", ex, "", "")
                End Try

                'attachments
                Try
                    ' attachmentNames is searched as one string, so in plain mode it gives at most
                    ' one entry no matter how many names match.
                    If tempKeywordData.search_attachment Then 'for attachments need to search in attachment string
                        If isRegex Then
                            rs4 = rx1.Matches(attachmentNames)
                            If rs4.count > 0 Then
                                Dim resStr = GenerateMatchCountDictionary(uniqueRegexList, rs4)

                                For Each singleRes In resStr
                                    regex_key = New keywordInput
                                    regex_key.keyword = singleRes
                                    regex_key.location = "in_attachments"
                                    tempRuleReturn.keywords.Add(regex_key)
                                    regex_key = Nothing
                                    createLogEntry(LogEntryType.Debug, String.Format("- added attachments: {0}", singleRes), "", Nothing, "", "")
                                Next
                                added_something = True
                                resStr = Nothing
                            End If
                        ElseIf rx1.IsMatch(attachmentNames) Then
                            regex_key = New keywordInput
                            regex_key.keyword = keyword
                            regex_key.location = "in_attachments"
                            tempRuleReturn.keywords.Add(regex_key)
                            createLogEntry(LogEntryType.Debug, String.Format("- added attachments: {0}", keyword), "", Nothing, "", "")
                            regex_key = Nothing
                            added_something = True
                        End If
                    End If
                Catch ex As Exception
                    createLogEntry(LogEntryType.Exception, "Error in regex attachment", "", ex, "", "")
                End Try

                'attachment data
                Try
                    ' Content search needs both the flag and the optional attachmentData argument;
                    ' without the argument this area is skipped silently.
                    If tempKeywordData.search_attachment_content AndAlso attachmentData IsNot Nothing Then
                        ' Each pair is an attachment name (Key) and its text (Value), and the name
                        ' is copied into the entry so the hit can be traced to its file.
                        For Each attachmentContent In attachmentData.attachmentData
                            If isRegex Then
                                rs5 = rx1.Matches(attachmentContent.Value)
                                If rs5.count > 0 Then
                                    If regex_key Is Nothing OrElse Not regex_key.attachment_names.Contains(attachmentContent.Key) Then
                                        Dim resStr = GenerateMatchCountDictionary(uniqueRegexList, rs5)

                                        For Each singleRes In resStr
                                            regex_key = New keywordInput
                                            regex_key.keyword = singleRes
                                            regex_key.location = "in_attachment_content"
                                            ' Because each entry carries one attachment name, the
                                            ' same text found in two attachments yields two
                                            ' entries, and both add to the counts.
                                            regex_key.attachment_names.Add(attachmentContent.Key)
                                            tempRuleReturn.keywords.Add(regex_key)
                                            regex_key = Nothing
                                            createLogEntry(LogEntryType.Debug, String.Format("- added attachment data: {0}", singleRes), "", Nothing, "", "")
                                        Next
                                        resStr = Nothing
                                    End If
                                    createLogEntry(LogEntryType.Debug, String.Format("- added attachment data: {0}", keyword), "", Nothing, "", "")
                                    added_something = True
                                End If
                            ElseIf rx1.IsMatch(attachmentContent.Value) Then
                                regex_key = New keywordInput
                                regex_key.keyword = keyword
                                regex_key.location = "in_attachment_content"
                                regex_key.attachment_names.Add(attachmentContent.Key)
                                tempRuleReturn.keywords.Add(regex_key)
                                regex_key = Nothing
                                added_something = True
                            End If
                        Next
                    End If
                Catch ex As Exception
                    createLogEntry(LogEntryType.Exception, "Error in regex attachment content", "", ex, "", "")
                End Try

                ' Only regex mode with at least one counted hit stores the tally, so a pattern
                ' that matched nothing leaves no key behind; a list taken from regex_match is the
                ' same object and is simply stored again.
                If isRegex AndAlso uniqueRegexList.Count > 0 Then
                    If tempRuleReturn.regex_match.ContainsKey("regex_" & regexStr) Then
                        tempRuleReturn.regex_match.Item("regex_" & regexStr) = uniqueRegexList
                    Else
                        tempRuleReturn.regex_match.Add("regex_" & regexStr, uniqueRegexList)
                    End If
                End If

                ' The flag can only be lowered: once a call finds nothing it stays False, so it
                ' survives a series of calls only if every call added something.
                If allKeywordTrack Then
                    allKeywordTrack = added_something
                End If

                ' Likewise, this flag stays True only while no call has added anything; the first
                ' call with a hit turns it False for good.
                If noKeywordTrack Then
                    noKeywordTrack = Not added_something
                End If
            Catch ex As Exception
                createLogEntry(LogEntryType.Exception, "Error in regex", "", ex, "", "")
            Finally
                rx1 = Nothing
                singleRes = Nothing
                rs2 = Nothing
                rs3 = Nothing
                rs4 = Nothing
                rs1 = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Normalizes each match and returns the distinct values, and meanwhile increments the
        ''' caller's per-text occurrence counts in place. Because the dictionary is passed by
        ''' reference and mutated, counts add up across every area and call that shares it.
        ''' </summary>
        Private Function GenerateMatchCountDictionary(ByRef uniqueRegexList As Dictionary(Of String, Integer), keywordMatchesData As Object) As HashSet(Of String)
            Dim setReturn As HashSet(Of String) = New HashSet(Of String)
            'create dictionary of matches for ui
            For Each k In keywordMatchesData
                ' Trimming and lowercasing make " Foo" and "FOO" the same key, and ToLower follows
                ' the current culture even though the regex itself is culture-invariant.
                Dim tempVar As Object = k.Value.Trim.ToLower
                setReturn.Add(tempVar)
                Dim tempInt As Integer = 1
                ' The count rises per occurrence and not per distinct value: matches "abc", "ABC"
                ' and "def" against an empty dictionary give abc 2 and def 1, while the returned
                ' set holds abc and def. TryGetValue overwrites the starting 1.
                If uniqueRegexList.TryGetValue(tempVar, tempInt) Then
                    uniqueRegexList(tempVar) = tempInt + 1
                Else
                    uniqueRegexList.Add(tempVar, 1)
                End If
            Next
            ' The set holds no duplicates, so the caller adds one keyword entry per distinct text
            ' even when the count is higher.
            Return setReturn
        End Function
    End Class
End Module
