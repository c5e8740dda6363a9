' Extracts text from a mail item with up to three chained regular expressions, splits a body into
' the current message and its quoted chain, classifies a mail by its subject prefix, and sends
' check and user-response requests to the Zenbetra API. check_AI_regex picks areas of the mail
' from the filter's scope entries, then narrows each area through the first, second and third
' patterns in turn. Each stage either keeps the matches or strips the pattern and keeps what is
' left. getEmailBodyData joins splitEmailBody and get_email_type into one emailBodyData result.
' The two API calls block the calling thread until the response arrives.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports NLog
Imports QueuedBackgroundWorker.OutlookSecurity
Imports System.Net.Http
Imports Zenbetra.API
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Zenbetra.Common.Logging
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.Threading.Tasks
Imports Zenbetra.API.Model.ApiExternal.CheckEmail
Imports Zenbetra.API.Model.ApiExternal.CheckEmailUserResponse
Imports Zenbetra.Outlook.Filters
Imports Zenbetra.Outlook.Objects
Imports ElveNix
Imports ZenmeTro.cr

''' <summary>
''' Class to handle the Api Requests
''' </summary>
Partial Public Module ZenmeTroAPI

    Partial Public Class af
        ''' <summary>
        ''' Returns the distinct trimmed strings found by the filter across every scope entry, or an
        ''' empty list when nothing matches. Each stage works only on the output of the stage before
        ''' it. For example, with s_1 matching a sentence and s_2 matching digits in that sentence,
        ''' only the digits are returned. A *_r flag set to True switches that stage from keeping
        ''' matches to removing them and keeping the remainder. Errors are logged at debug level and
        ''' never thrown, so callers always get a list, possibly partial.
        ''' </summary>
        Public Shared Function check_AI_regex(ByRef filter As API_Regex_filters, ByRef header As String, ByRef emailBody As String, ByVal newBody As String, ByVal oldBody As String, ByRef html_emailBody As String, ByRef subject As String, ByRef attachments As List(Of String), ByRef attachmentData As attachmentCheck) As List(Of String)
            Dim textObject As String = String.Empty
            Dim returnString As New List(Of String)
            Dim tempString As String = String.Empty
            Dim regexA As Regex = Nothing
            Dim regexB As Regex = Nothing
            Dim regexC As Regex = Nothing
            Try
                ' A blank pattern leaves its Regex as Nothing, and the later stage that would use
                ' it is skipped by the blank checks on s_2 and s_3.
                If String.IsNullOrWhiteSpace(filter.s_1) = False Then regexA = New Regex(filter.s_1)
                If String.IsNullOrWhiteSpace(filter.s_2) = False Then regexB = New Regex(filter.s_2)
                If String.IsNullOrWhiteSpace(filter.s_3) = False Then regexC = New Regex(filter.s_3)
                ' Each scope entry has the form "area-length", for example "s-10" for the first
                ' ten characters of the subject. Each entry has its own Try, so a failing entry is
                ' logged and the rest still run.
                For Each scope As String In filter.scope
                    Try
                        Dim areaType As String = Split(scope, "-")(0)
                        Dim charNumber As Integer
                        ' A missing length ("b") throws on index 1, and a non-numeric one ("b-x")
                        ' fails conversion; both fall back to 0, which means the whole area.
                        Try
                            charNumber = Split(scope, "-")(1)
                        Catch ex As Exception
                            charNumber = 0
                        End Try
                        ' Cleared per entry so the "a" and "ac" cases, which append, start from an
                        ' empty string rather than the previous area's text.
                        textObject = String.Empty
                        Select Case areaType
                            Case "b"
                                ' Left returns the whole string when the length exceeds it, so
                                ' "b-5000" on a 300 character body reads all 300. A negative
                                ' length makes Left throw, and the entry is dropped by the scope
                                ' handler.
                                If charNumber = 0 Then
                                    textObject = emailBody
                                Else
                                    textObject = Left(emailBody, charNumber)
                                End If
                            Case "html"
                                If charNumber = 0 Then
                                    textObject = html_emailBody
                                Else
                                    textObject = Left(html_emailBody, charNumber)
                                End If
                            Case "s"
                                If charNumber = 0 Then
                                    textObject = subject
                                Else
                                    textObject = Left(subject, charNumber)
                                End If
                            Case "n"
                                If charNumber = 0 Then
                                    textObject = newBody
                                Else
                                    textObject = Left(newBody, charNumber)
                                End If
                            Case "o"
                                If charNumber = 0 Then
                                    textObject = oldBody
                                Else
                                    textObject = Left(oldBody, charNumber)
                                End If
                            Case "h"
                                If charNumber = 0 Then
                                    textObject = header
                                Else
                                    textObject = Left(header, charNumber)
                                End If
                            ' Builds the text from attachment names without their extensions, with
                            ' underscores read as spaces. For example "Q3_invoice_final.pdf"
                            ' becomes " Q3 invoice final". The length part of the scope is ignored
                            ' here.
                            Case "a"
                                If attachments IsNot Nothing Then
                                    If attachments.Count > 0 Then
                                        Dim fileName As String = String.Empty
                                        For Each attach As String In attachments
                                            Try
                                                fileName = String.Empty
                                                fileName = Path.GetFileNameWithoutExtension(attach)
                                                fileName = fileName.Replace("_", " ")
                                                textObject = textObject & " " & fileName
                                            Catch ex As Exception

                                            End Try
                                        Next
                                    End If
                                End If
                            ' Joins every stored attachment content value, each preceded by a
                            ' space; the length part of the scope is ignored here too.
                            Case "ac"
                                If attachmentData IsNot Nothing Then
                                    If attachmentData.attachmentData.Count > 0 Then
                                        For Each data As String In attachmentData.attachmentData.Values
                                            Try
                                                textObject = textObject & " " & data
                                            Catch ex As Exception

                                            End Try
                                        Next
                                    End If
                                End If
                            ' An unknown area yields an empty string, so the patterns still run
                            ' but only against empty text.
                            Case Else
                                textObject = String.Empty
                        End Select
                        ' Nothing only reaches here when a source area passed in is Nothing and
                        ' the length is 0, because Left returns an empty string for Nothing.
                        If textObject IsNot Nothing Then
                            ' Keep mode for stage one: every match of the first pattern goes on to
                            ' the next stage, or into the result if there is no second pattern.
                            If filter.s_1_r = False Then
                                Dim matchA As Object = regexA.Matches(textObject)
                                If matchA IsNot Nothing Then
                                    If matchA.count > 0 Then
                                        ' With a second pattern, each stage-one match is searched
                                        ' separately, so stage-two hits can never span two
                                        ' stage-one matches.
                                        If (String.IsNullOrWhiteSpace(filter.s_2) = False) Then
                                            For Each matchAy As Object In matchA
                                                Try
                                                    ' Stage two either keeps its own matches or, in
                                                    ' remove mode at the branch below, deletes them from
                                                    ' the stage-one match and keeps what remains.
                                                    If filter.s_2_r = False Then
                                                        Dim matchB As Object = regexB.Matches(matchAy.Value)
                                                        If matchB IsNot Nothing Then
                                                            If matchB.count > 0 Then
                                                                If String.IsNullOrWhiteSpace(filter.s_3) = False Then
                                                                    For Each matchBy As Object In matchB
                                                                        Try
                                                                            ' Stage three runs on each stage-two match. Its
                                                                            ' results are trimmed, optionally lowercased and
                                                                            ' added once each; Contains is case-sensitive, so
                                                                            ' "ABC" and "abc" are separate unless lowercasing is
                                                                            ' on.
                                                                            If filter.s_3_r = False Then
                                                                                Dim matchC As Object = regexC.Matches(matchBy.Value)
                                                                                For Each matchCy As Object In matchC
                                                                                    Try
                                                                                        tempString = Trim(matchCy.Value)
                                                                                        If Settings.LowercaseRegexMatches Then tempString = LCase(tempString)
                                                                                        If returnString.Contains(tempString) = False Then returnString.Add(tempString)
                                                                                    Catch ex As Exception
                                                                                        CreateLogEntry(LogEntryType.Debug, "- matchC error", "", ex, "", "")
                                                                                    End Try
                                                                                Next
                                                                            Else
                                                                                ' Remove mode for stage three: for example, regexC
                                                                                ' "\D" on "No. 4711" leaves "4711". A match wholly
                                                                                ' consumed by the pattern adds nothing.
                                                                                Try
                                                                                    tempString = regexC.Replace(matchBy.Value, String.Empty)
                                                                                    If tempString <> String.Empty Then
                                                                                        tempString = Trim(tempString)
                                                                                        If Settings.LowercaseRegexMatches Then tempString = LCase(tempString)
                                                                                        If returnString.Contains(tempString) = False Then returnString.Add(tempString)
                                                                                    End If
                                                                                Catch ex As Exception
                                                                                    CreateLogEntry(LogEntryType.Debug, "- matchB error", "", ex, "", "")
                                                                                End Try
                                                                            End If
                                                                        Catch ex As Exception
                                                                            CreateLogEntry(LogEntryType.Debug, "- matchB error", "", ex, "", "")
                                                                        End Try
                                                                    Next
                                                                Else
                                                                    ' No third pattern, so the stage-two matches
                                                                    ' themselves are the result.
                                                                    For Each matchBy As Object In matchB
                                                                        Try
                                                                            tempString = Trim(matchBy.Value)
                                                                            If Settings.LowercaseRegexMatches Then tempString = LCase(tempString)
                                                                            If returnString.Contains(tempString) = False Then returnString.Add(tempString)
                                                                        Catch ex As Exception
                                                                            CreateLogEntry(LogEntryType.Debug, "- matchB error2", "", ex, "", "")
                                                                        End Try
                                                                    Next
                                                                End If
                                                            End If
                                                        End If
                                                    Else
                                                        Try
                                                            tempString = regexB.Replace(matchAy.Value, "")
                                                            If tempString <> String.Empty Then
                                                                tempString = Trim(tempString)
                                                                If Settings.LowercaseRegexMatches Then tempString = LCase(tempString)
                                                                If returnString.Contains(tempString) = False Then returnString.Add(tempString)
                                                            End If
                                                        Catch ex As Exception
                                                            CreateLogEntry(LogEntryType.Debug, "- matchB error2", "", ex, "", "")
                                                        End Try
                                                    End If
                                                Catch ex As Exception
                                                    CreateLogEntry(LogEntryType.Debug, "- matchA error", "", ex, "", "")
                                                End Try
                                            Next
                                        Else
                                            ' No second pattern, so stage-one matches are the
                                            ' result.
                                            For Each matchAy As Object In matchA
                                                Try
                                                    ' Header matches are never lowercased, even when
                                                    ' LowercaseRegexMatches is on; every other area
                                                    ' follows the setting.
                                                    If areaType = "h" Then
                                                        tempString = Trim(matchAy.Value)
                                                    Else
                                                        If Settings.LowercaseRegexMatches Then
                                                            tempString = LCase(Trim(matchAy.Value))
                                                        Else
                                                            tempString = Trim(matchAy.Value)
                                                        End If
                                                    End If
                                                    If returnString.Contains(tempString) = False Then returnString.Add(tempString)
                                                Catch ex As Exception
                                                    CreateLogEntry(LogEntryType.Debug, "- matchA error2", "", ex, "", "")
                                                End Try
                                            Next
                                        End If
                                    End If
                                End If
                            Else
                                ' Remove mode for stage one applies to the whole area text and
                                ' yields at most one string. The later patterns are not applied in
                                ' this mode.
                                Try
                                    tempString = regexA.Replace(textObject, "")
                                    If tempString <> String.Empty Then
                                        tempString = Trim(tempString)
                                        If Settings.LowercaseRegexMatches Then tempString = LCase(tempString)
                                        If returnString.Contains(tempString) = False Then returnString.Add(tempString)
                                    End If
                                Catch ex As Exception
                                    CreateLogEntry(LogEntryType.Debug, "- matchB error", "", ex, "", "")
                                End Try
                            End If
                        End If
                    Catch ex As Exception
                        ' Logged at debug level only; the loop continues with the next scope
                        ' entry.
                        CreateLogEntry(LogEntryType.Debug, "- scope error", "", ex, "", "")
                    End Try
                Next
                Return returnString
            Catch ex As Exception
                ' Returns whatever was collected before the failure instead of throwing.
                CreateLogEntry(LogEntryType.Debug, "- general filter error", "", ex, "", "")
                Return returnString
            End Try
        End Function

        ''' <summary>
        ''' Splits emailBody at the earliest of two quote markers: body gets the text before the
        ''' marker and chain gets the marker and everything after it. When neither marker is found,
        ''' body is the whole text and chain is empty.
        ''' </summary>
        Public Shared Sub splitEmailBody(ByRef emailBody As String, ByRef body As String, ByRef chain As String)
            Dim regMatchA As Match = Nothing
            Dim position1 As Integer = -1

            Dim regMatchB As Match = Nothing
            Dim position2 As Integer = -1
            Dim position3 As Integer = -1
            ' Finds a "From: " line followed by a line that starts with a capitalised word and a
            ' colon, such as "Sent: ". The ".+" also absorbs a carriage return, so CRLF text
            ' matches as well as LF.
            regMatchA = Regex.Match(emailBody, "(" & vbLf & "|^)From: .+" & vbLf & "([A-Z][a-z]+: )")
            If regMatchA IsNot Nothing Then
                position1 = regMatchA.Index
            End If

            ' Regex.Match never returns Nothing. A failed match has Index 0, so "not found" shows
            ' up as a position of 0 rather than -1.
            regMatchB = Regex.Match(emailBody, oldBodySplitMobile)
            If regMatchB IsNot Nothing Then
                position2 = regMatchB.Index
            End If

            ' Positions below 1 count as absent, which also ignores a marker at the very start of
            ' the text. For example, markers at 0 and 120 give 120, and markers at 300 and 120
            ' give 120.
            If position1 < 1 Then
                position3 = position2
            ElseIf position2 < 1 Then
                position3 = position1
            Else
                position3 = Math.Min(position2, position1)
            End If


            ' For example, a 500 character body split at 120 gives body as the first 120
            ' characters and chain as the last 380.
            If position3 < 1 Then
                body = emailBody
                chain = String.Empty
            Else
                body = Left(emailBody, position3)
                chain = Right(emailBody, emailBody.Length - position3)
            End If
        End Sub

        ''' <summary>
        ''' Fills current and old through the ByRef split and sets the type from the subject. If
        ''' anything throws, the partly filled object is returned instead of raising an error.
        ''' </summary>
        Public Function getEmailBodyData(emailBody As String, subject As String, replyToID As String) As emailBodyData
            Dim tData As New emailBodyData
            Try
                tData.emailType = "new_email"
                ' The "new_email" set just above stays only if the split throws before the subject
                ' is classified.
                splitEmailBody(emailBody, tData.current, tData.old)
                tData.emailType = get_email_type(subject)
                CreateLogEntry(LogEntryType.Debug, $"- splitEmailBody - type: {tData.emailType}", "", Nothing, "", "")
                Return tData
            Catch ex As Exception
                Return tData
            End Try
        End Function

        ''' <summary>
        ''' Returns "reply", "forward" or "new_email" from the subject's prefix. The parameter is
        ''' untyped, so its members are resolved late. Only the listed casings are recognised, so
        ''' "Re: x" gives "reply", "Fwd: x" gives "forward", and "rE: x" gives "new_email".
        ''' </summary>
        Public Function get_email_type(subject) As String
            Dim outString = "new_email"

            Try
                If subject IsNot Nothing Then
                    If subject.Length > 3 Then
                        ' Subjects shorter than four characters skip this check. The colon and the
                        ' trailing space are required, so "Re:x" stays "new_email".
                        If Left(subject, 4) = "Re: " OrElse Left(subject, 4) = "RE: " OrElse Left(subject, 4) = "re: " Then
                            outString = "reply"
                        ElseIf Left(subject, 4) = "FW: " OrElse Left(subject, 4) = "Fw: " OrElse Left(subject, 4) = "fw: " OrElse Left(subject, 5) = "Fwd: " OrElse (subject.Length > 4 AndAlso Left(subject, 5) = "FWD: ") OrElse (subject.Length > 4 AndAlso Left(subject, 5) = "fwd: ") Then
                            outString = "forward"
                        End If
                    End If
                End If

            Catch ex As Exception
                ' Any failure, such as a subject type without Length, falls back to the default
                ' classification.
                outString = "new_email"
            End Try

            Return outString
        End Function

        ''' <summary>
        ''' Sends the rule-check input to the API and returns the raw response text. Failures reach
        ''' the caller through the rethrow.
        ''' </summary>
        Private Function requestCheck(ByVal API_RuleCheckUpload As CheckEmailInput) As String
            Try
                ' Task.Run starts the API call on the thread pool, away from the caller's
                ' synchronization context. .Result then blocks this thread until the call
                ' completes and wraps any failure in an AggregateException.
                Dim res As Zenbetra.API.Response = Task.Run(Function() Module1.Api.Email.CheckEmail(API_RuleCheckUpload)).Result

                Return res.RawResponse
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Stamps the user-response input with the version, the local time, the lowercased user
        ''' name, the domain and the action name, then sends it and waits for the reply. Any
        ''' failure, including a bad user name, is rethrown to the caller.
        ''' </summary>
        Public Sub sendUserResponse(ByVal API_UserResponseUpload As CheckEmailUserResponseInput, ByVal username As String)
            Try
                API_UserResponseUpload.Version = Me.version
                API_UserResponseUpload.LocalTime = DateTime.Now
                ' RbUsername is filled only when the rule builder setting is on; Username is
                ' filled in every case.
                If Settings.HasRuleBuilder Then
                    API_UserResponseUpload.RbUsername = LCase(username)
                End If
                API_UserResponseUpload.Username = LCase(username)
                API_UserResponseUpload.UserDomain = Split(LCase(username), "@")(1)
                API_UserResponseUpload.CrAction = "user_response"

                ' Blocks until the API answers, in the same way as requestCheck. The raw response
                ' is read but not returned.
                Dim res As Zenbetra.API.Response = Task.Run(Function() Module1.Api.Email.CheckEmailUserResponse(API_UserResponseUpload)).Result
                Dim resp As String = res.RawResponse
            Catch ex As Exception
                Throw
            End Try
        End Sub

    End Class

End Module
