' Scans Outlook attachments for rule keywords on a background worker and keeps per-email results
' so a send check can wait for them. ProcessAttachmentBackground tags the parent mail with an ID
' held in a MAPI named property, records the attachment in attachmentTracker under that ID, and
' queues ProcessAttachment_Run, which extracts text by file extension, matches each rule's
' keywords with regexes and collects the keywords found. ProcessAttachment_Completed writes the
' result back, and waitForAttachmentScanning polls until no attachment of the email is unprocessed
' before merging keywords per file name. Tracker updates, removals and the processing check take
' attachmentTrackerLock. Other helpers read attachment bytes from Outlook or a cache folder and
' detect ZIP or GZip data and encrypted ZIP entries.
Imports QueuedBackgroundWorker
Imports System.Drawing
Imports System.Windows.Forms.Screen
Imports Newtonsoft.Json
Imports ZenmeTroAPI
Imports System.Threading
Imports System.Text.StringBuilder
Imports System.IO
Imports Zenbetra.MAPI
Imports Ionic.Zip
Imports IFilterTextReader
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Zenbetra.Common.Logging

Module AttachmentScanning

    ''' <summary>
    ''' Set True at the start of each run and False in each completion handler, so with overlapping
    ''' scans it reflects the latest of those events rather than a count of running scans.
    ''' </summary>
    Public backgroundScanning As Boolean
    ''' <summary>
    ''' The one loading window shared by ProcessingGif_load and ProcessingGif_close.
    ''' </summary>
    Public processFrm As System.Windows.Forms.Form

    ''' <summary>
    ''' Keyed by the email ID from get_or_set_EmailID; the start, end, remove and processing-check
    ''' methods access it only while holding attachmentTrackerLock.
    ''' </summary>
    Public attachmentTracker As Generic.Dictionary(Of String, emailInfo) = New Generic.Dictionary(Of String, emailInfo)
    Public attachmentTrackerLock As Object = New Object

    ''' <summary>
    ''' Tracker entry for one email; attachments_info holds one attachmentInfo per distinct
    ''' temporary file path.
    ''' </summary>
    Class emailInfo

        Public attachments_processed As Boolean
        Public attachments_info As List(Of attachmentInfo) = New List(Of attachmentInfo)

    End Class
    ''' <summary>
    ''' filePath matches a scan's result to its tracker entry, while id (display name plus size)
    ''' matches removals; keywords holds each matched keyword once.
    ''' </summary>
    Class attachmentInfo

        Public filePath As String
        Public filename As String
        Public id As String
        Public found As Boolean = False
        Public is_processed As Boolean = False
        Public keywords As New List(Of String)

    End Class
    ''' <summary>
    ''' Carries the email ID and attachment into the worker and back to the completion handler.
    ''' </summary>
    Class processAttachmentBus

        Public emailID As String
        Public attachment As attachmentInfo = New attachmentInfo

    End Class
    ''' <summary>
    ''' Runs on the caller's thread; it only registers the attachment and queues the scan, so it
    ''' returns before any text is read. The Exit Sub inside Try still runs the Finally block.
    ''' </summary>
    Public Sub ProcessAttachmentBackground(attachment As Outlook.Attachment) 'thread #19

        Dim attachmentBus As processAttachmentBus = New processAttachmentBus
        Dim attachmentLocation As String = String.Empty

        createLogEntry(LogEntryType.TRACE, "thread", Thread.CurrentThread.ManagedThreadId, Nothing, "", "")

        Try
            If TypeOf attachment Is Outlook.Attachment Then

                createLogEntry(LogEntryType.TRACE, "temp location", CObj(attachment).GetTemporaryFilePath(), Nothing, "", "")
                ' The worker reads this temporary file later, so the file must still exist when
                ' the queued run starts.
                attachmentLocation = CObj(attachment).GetTemporaryFilePath()

                ' An empty ID (parent not a mail item, or the property could not be read or
                ' written) files the attachment under the "" key.
                attachmentBus.emailID = get_or_set_EmailID(attachment)
                attachmentBus.attachment.filePath = attachmentLocation
                attachmentBus.attachment.filename = attachment.FileName

                ' For example "report.docx" of 2048 bytes gives "report.docx2048";
                ' RemoveAttachment builds the id the same way to find the entry, and two
                ' attachments with the same name and size share it.
                attachmentBus.attachment.id = attachment.DisplayName & attachment.Size.ToString
                ' Registered before queueing so a waiting send check already sees it as
                ' unprocessed. The same attachmentInfo object goes into the tracker, so
                ' is_processed set by the worker shows there at once, before the completion
                ' handler runs.
                updateAttachmentTracker_start(attachmentBus)

                ' ProcessAttachment_Run receives attachmentBus on the worker, and its return value
                ' is handed to ProcessAttachment_Completed.
                BackgroundWorkers.attachmentCheckWorker.RunAsync(Of processAttachmentBus, processAttachmentBus) _
            (AddressOf ProcessAttachment_Run, attachmentBus, AddressOf ProcessAttachment_Completed)

                createLogEntry(LogEntryType.TRACE, "attachmentTracker.Count", attachmentTracker.Count, Nothing, "", "")

                Exit Sub

            End If

        Catch ex As Exception
            createLogEntry(LogEntryType.ERR_, "general error", String.Empty, ex, "", "")
        Finally
            attachmentBus = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Removes the tracker entry whose id matches this attachment's name and size; only the first
    ''' match goes, since FindIndex returns one index. If its scan is still running, the later
    ''' completion finds no filePath match and changes nothing.
    ''' </summary>
    Public Sub RemoveAttachment(attachment As Outlook.Attachment)

        Dim attachmentBus As processAttachmentBus = New processAttachmentBus

        createLogEntry(LogEntryType.TRACE, "thread", Thread.CurrentThread.ManagedThreadId, Nothing, "", "")

        Try

            If TypeOf attachment Is Outlook.Attachment Then

                attachmentBus.attachment.id = attachment.DisplayName & attachment.Size.ToString
                createLogEntry(LogEntryType.TRACE, "id", attachmentBus.attachment.id, Nothing, "", "")

                ' If the mail had no ID yet, a new one is written here; the tracker then has no
                ' entry for it and nothing is removed.
                attachmentBus.emailID = get_or_set_EmailID(attachment)
                AttachmentTracker_removeAttachment(attachmentBus)
                createLogEntry(LogEntryType.TRACE, "attachment removed", "", Nothing, "", "")

            End If

        Catch ex As Exception
            createLogEntry(LogEntryType.ERR_, "general error", String.Empty, ex, "", "")
        Finally
            attachmentBus = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns the ID string held in a named property of the attachment's parent mail item. If
    ''' reading throws, a new GUID string is written to the property and returned; the result is
    ''' empty when the parent isn't a mail item or the write fails. The parent and its accessor are
    ''' COM objects obtained here, so Finally releases them on every path.
    ''' </summary>
    Private Function get_or_set_EmailID(attachment As Outlook.Attachment) As String

        Dim emailPropertyAccessor As Outlook.PropertyAccessor = Nothing
        Dim email As Outlook.MailItem = Nothing

        Const email_id_prop = "http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRid"

        Dim email_id As String = String.Empty

        Try
            If TypeOf attachment.Parent Is Outlook.MailItem Then
                email = TryCast(attachment.Parent, Outlook.MailItem)
                emailPropertyAccessor = email.PropertyAccessor
                Try
                    ' GetProperty raises an error when the property is absent, which is the path
                    ' that leads to creating an ID. A successful read returns at once, and Finally
                    ' still releases the COM objects.
                    email_id = emailPropertyAccessor.GetProperty(email_id_prop)
                    Return email_id
                Catch ex As Exception
                    email_id = String.Empty
                End Try

                If email_id = String.Empty Then

                    Dim id As Guid

                    Try
                        id = Guid.NewGuid()
                        ' email_id is assigned only after SetProperty succeeds, so a caller never
                        ' gets an ID that was not written to the item.
                        emailPropertyAccessor.SetProperty(email_id_prop, id.ToString)
                        email_id = id.ToString()
                    Catch ex As Exception
                        email_id = String.Empty
                    End Try

                End If

            End If
        Catch ex As Exception
            email_id = String.Empty
        Finally
            If emailPropertyAccessor IsNot Nothing Then
                Marshal.ReleaseComObject(emailPropertyAccessor)
                emailPropertyAccessor = Nothing
            End If
            If email IsNot Nothing Then
                Marshal.ReleaseComObject(email)
                email = Nothing
            End If

        End Try
        Return email_id

    End Function

    ''' <summary>
    ''' Same read-or-create logic for a mail item the caller passes in. Only the accessor is
    ''' released here; the item itself stays with the caller.
    ''' </summary>
    Private Function get_or_set_EmailID(email As Outlook.MailItem) As String

        Dim emailPropertyAccessor As Outlook.PropertyAccessor = Nothing

        Const email_id_prop = "http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRid"

        Dim email_id As String = String.Empty

        Try
            emailPropertyAccessor = email.PropertyAccessor
            Try
                email_id = emailPropertyAccessor.GetProperty(email_id_prop)
                Return email_id
            Catch ex As Exception
                email_id = String.Empty
            End Try

            If email_id = String.Empty Then

                Dim id As Guid

                Try
                    id = Guid.NewGuid()
                    emailPropertyAccessor.SetProperty(email_id_prop, id.ToString)
                    email_id = id.ToString()
                Catch ex As Exception
                    email_id = String.Empty
                End Try

            End If

        Catch ex As Exception
            email_id = String.Empty
        Finally
            If emailPropertyAccessor IsNot Nothing Then
                Marshal.ReleaseComObject(emailPropertyAccessor)
                emailPropertyAccessor = Nothing
            End If

        End Try
        Return email_id

    End Function

    ''' <summary>
    ''' Read-only form: a mail without the property gives an empty string and no ID is written, so
    ''' flushing an unscanned email leaves the item unchanged.
    ''' </summary>
    Private Function get_EmailID(email As Outlook.MailItem) As String

        Dim emailPropertyAccessor As Outlook.PropertyAccessor = Nothing

        Const email_id_prop = "http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRid"

        Dim email_id As String = String.Empty

        Try
            emailPropertyAccessor = email.PropertyAccessor
            Try
                email_id = emailPropertyAccessor.GetProperty(email_id_prop)
                Return email_id
            Catch ex As Exception
                email_id = String.Empty
            End Try


        Catch ex As Exception
            email_id = String.Empty
        Finally
            If emailPropertyAccessor IsNot Nothing Then
                Marshal.ReleaseComObject(emailPropertyAccessor)
                emailPropertyAccessor = Nothing
            End If

        End Try
        Return email_id

    End Function

    ''' <summary>
    ''' Runs on the worker thread. Every exit, including empty text and exceptions, sets
    ''' is_processed to True, which is what ends the loop in waitForAttachmentScanning.
    ''' getAttachmentText rethrows its errors, so they land in the Catch below.
    ''' </summary>
    Public Function ProcessAttachment_Run(input As processAttachmentBus) As processAttachmentBus 'thread #18

        createLogEntry(LogEntryType.TRACE, "thread", Thread.CurrentThread.ManagedThreadId, Nothing, "", "")
        backgroundScanning = True

        Dim scanTimer As Stopwatch = New Stopwatch
        Dim attachment_text As String = String.Empty
        Dim SearchString_text As String = String.Empty
        Dim tempReturn As API_CheckEmailInput_JSON = New API_CheckEmailInput_JSON
        Dim rules As List(Of API_rules) = New List(Of API_rules)
        Dim ruleUpdates As API_RuleSyncOutputUser = New API_RuleSyncOutputUser

        Dim addins As String = String.Empty

        Try
            scanTimer.Start()
            attachment_text = getAttachmentText(input.attachment.filePath)

            ' Extensions without an extractor and files with no text return here with no keywords.
            If attachment_text = String.Empty Then

                input.attachment.is_processed = True
                createLogEntry(LogEntryType.TRACE, "No text in attachment", "", Nothing, "", "")
                Return input

            End If
            ' The rules are deserialised from RulesDatabaseSerialised on each run, so every scan
            ' uses the rule set current when it runs.
            ruleUpdates = JsonConvert.DeserializeObject(Of API_RuleSyncOutputUser)(RulesDatabaseSerialised)

            regexAttachment(tempReturn, ruleUpdates.rule_updates, attachment_text)
            ' Copies each matched keyword from all rule results into the attachment once.
            add_keywords(tempReturn, input)

            scanTimer.Stop()
            createLogEntry(LogEntryType.TRACE, "Checked attachment", "time: " & scanTimer.ElapsedMilliseconds & "; Is_match: " & input.attachment.found & "; Length: " & attachment_text.Length & "; Keywords: " & input.attachment.keywords.Count, Nothing, "", "")
            scanTimer.Reset()

            input.attachment.is_processed = True
            Return input

        Catch ex As Exception
            ' Any failure still marks the attachment as processed so waiting callers can continue.
            input.attachment.is_processed = True
            createLogEntry(LogEntryType.ERR_, "general error", String.Empty, ex, "", "")
            Return input
        End Try


    End Function

    ''' <summary>
    ''' Replaces the tracker entry that has the same filePath with the worker's result; an entry
    ''' removed in the meantime is not brought back.
    ''' </summary>
    Public Sub ProcessAttachment_Completed(result As processAttachmentBus, err As Exception) 'thread #0
        createLogEntry(LogEntryType.TRACE, "thread", Thread.CurrentThread.ManagedThreadId, Nothing, "", "")
        updateAttachmentTracker_end(result)

        backgroundScanning = False
        createLogEntry(LogEntryType.TRACE, "end", "", Nothing, "", "")

    End Sub

    ''' <summary>
    ''' Blocks the calling thread, polling every 10 ms while any tracked attachment of this email is
    ''' unprocessed; the loop has no limit of its own. It then maps each file name to its
    ''' space-joined keywords, appending when a name repeats: two "a.docx" entries with {x} and {y,
    ''' z} give "x y z".
    ''' </summary>
    Public Function waitForAttachmentScanning(email As Outlook.MailItem) As attachmentCheck

        Dim emailID As String = String.Empty
        Try
            ' Uses the read-or-create form, so a mail without an ID is stamped with one; the
            ' tracker then has no entry for it and the result is empty.
            emailID = get_or_set_EmailID(email)
        Catch ex As Exception
            emailID = String.Empty
        End Try

        If emailID <> String.Empty Then

            While (isAttachmentProcessing(emailID))

                Thread.Sleep(10)
                createLogEntry(LogEntryType.DEBUG_, "attachments still scanning", True, Nothing, "", "")

            End While

        End If

        Dim attachmentData As attachmentCheck = New attachmentCheck
        Dim accumulatedAttachmentText As String = String.Empty
        ' With an empty ID the wait is skipped, but attachments filed under the "" key are still
        ' collected here.
        If attachmentTracker.ContainsKey(emailID) Then
            For Each attachment As attachmentInfo In attachmentTracker(emailID).attachments_info
                If attachmentData.attachmentData.ContainsKey(attachment.filename) = False Then
                    attachmentData.attachmentData.Add(attachment.filename, String.Join(" ", attachment.keywords))
                Else
                    accumulatedAttachmentText = attachmentData.attachmentData(attachment.filename)
                    accumulatedAttachmentText = accumulatedAttachmentText & " " & String.Join(" ", attachment.keywords)
                    attachmentData.attachmentData(attachment.filename) = accumulatedAttachmentText
                End If
            Next
        End If

        Return attachmentData

    End Function

    ''' <summary>
    ''' Returns the live tracker entry rather than a copy, or Nothing when the ID is unknown,
    ''' because the dictionary indexer's KeyNotFoundException is caught.
    ''' </summary>
    Public Function getAttachmentKeywords(emailId As String) As emailInfo

        Try
            Return attachmentTracker(emailId)
        Catch ex As Exception
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Drops the whole tracker entry for a mail item. It uses the read-only ID lookup so no
    ''' property is written, and any exception is ignored.
    ''' </summary>
    Public Sub AttachmentTracker_flushEmail(item As Object)

        Dim emailID As String = String.Empty

        Try

            If TypeOf item Is Outlook.MailItem Then

                emailID = get_EmailID(TryCast(item, Outlook.MailItem))
                createLogEntry(LogEntryType.TRACE, "retrieved email ID", emailID, Nothing, "", "")
                If emailID <> String.Empty Then
                    AttachmentTracker_removeEmailDraft(emailID)
                    createLogEntry(LogEntryType.TRACE, "removed from attachment tracker", "", Nothing, "", "")
                End If

            Else
                createLogEntry(LogEntryType.TRACE, "item not mail item", "", Nothing, "", "")
            End If

        Catch ex As Exception

        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Creates the email's entry with this attachment, or appends it when no entry has the same
    ''' filePath. A repeated path is ignored, so that bus's attachment never enters the tracker; its
    ''' completion still replaces the existing entry that has the path.
    ''' </summary>
    Private Sub updateAttachmentTracker_start(input As processAttachmentBus)

        SyncLock attachmentTrackerLock


            If attachmentTracker.ContainsKey(input.emailID) = False Then

                Dim info As emailInfo = New emailInfo
                info.attachments_processed = False
                info.attachments_info = New List(Of attachmentInfo) From {
                    input.attachment
                }
                attachmentTracker(input.emailID) = info
                info = Nothing

                Exit Sub

            End If

            ' A null list is handled by replacing the whole entry with a new one holding just this
            ' attachment.
            If attachmentTracker(input.emailID).attachments_info IsNot Nothing Then

                If attachmentTracker(input.emailID).attachments_info.Exists(Function(x) x.filePath = input.attachment.filePath) = False Then
                    attachmentTracker(input.emailID).attachments_info.Add(input.attachment)
                    Exit Sub
                End If

            Else

                Dim info As emailInfo = New emailInfo
                info.attachments_processed = False
                info.attachments_info = New List(Of attachmentInfo) From {
                    input.attachment
                }
                attachmentTracker(input.emailID) = info
                info = Nothing

            End If

        End SyncLock

    End Sub

    ''' <summary>
    ''' Swaps in the finished attachment by filePath; an email or path that is no longer tracked is
    ''' left alone.
    ''' </summary>
    Private Sub updateAttachmentTracker_end(input As processAttachmentBus)

        SyncLock attachmentTrackerLock

            If attachmentTracker.ContainsKey(input.emailID) = True Then

                If attachmentTracker(input.emailID).attachments_info IsNot Nothing Then

                    Dim indexAttachment As Integer = attachmentTracker(input.emailID).attachments_info.FindIndex(Function(x) x.filePath = input.attachment.filePath)

                    If indexAttachment <> -1 Then
                        attachmentTracker(input.emailID).attachments_info(indexAttachment) = input.attachment
                    End If

                End If

            End If

        End SyncLock

    End Sub

    ''' <summary>
    ''' True only if the email is tracked and at least one attachment has is_processed False; an
    ''' unknown ID or a null list counts as done.
    ''' </summary>
    Private Function isAttachmentProcessing(emailID As String) As Boolean

        SyncLock attachmentTrackerLock

            createLogEntry(LogEntryType.TRACE, "checking for emailID", emailID, Nothing, "", "")

            If attachmentTracker.ContainsKey(emailID) = False Then
                createLogEntry(LogEntryType.TRACE, "email ID doesn't exist in tracker", "", Nothing, "", "")
                Return False
            End If

            If attachmentTracker(emailID).attachments_info IsNot Nothing Then

                For Each attachment As attachmentInfo In attachmentTracker(emailID).attachments_info

                    If attachment.is_processed = False Then

                        createLogEntry(LogEntryType.TRACE, "attachment still processing", attachment.filePath, Nothing, "", "")
                        Return True

                    End If
                Next
                Return False

            Else
                Return False
            End If

        End SyncLock
    End Function

    ''' <summary>
    ''' Called by AttachmentTracker_flushEmail; an unknown ID is a no-op.
    ''' </summary>
    Private Sub AttachmentTracker_removeEmailDraft(emailID As String)

        SyncLock attachmentTrackerLock

            createLogEntry(LogEntryType.TRACE, "removing emailID", emailID, Nothing, "", "")

            If attachmentTracker.ContainsKey(emailID) = True Then
                attachmentTracker.Remove(emailID)
                createLogEntry(LogEntryType.TRACE, "emailID removed", "", Nothing, "", "")
            End If

        End SyncLock
    End Sub

    ''' <summary>
    ''' Matches on id, not filePath, because removal starts from an Outlook attachment whose
    ''' temporary path is not read.
    ''' </summary>
    Private Sub AttachmentTracker_removeAttachment(input As processAttachmentBus)

        SyncLock attachmentTrackerLock


            If attachmentTracker.ContainsKey(input.emailID) = True Then

                If attachmentTracker(input.emailID).attachments_info IsNot Nothing Then

                    Dim indexAttachment As Integer = attachmentTracker(input.emailID).attachments_info.FindIndex(Function(x) x.id = input.attachment.id)

                    If indexAttachment <> -1 Then
                        attachmentTracker(input.emailID).attachments_info.RemoveAt(indexAttachment)
                    End If

                End If

            End If

        End SyncLock

    End Sub

    ''' <summary>
    ''' Flattens the keywords of every rule result into the attachment's list. List.Contains
    ''' compares ordinally, so "Secret" and "secret" from different rules are both kept even though
    ''' matching ignores case.
    ''' </summary>
    Private Sub add_keywords(ByRef tempReturn As API_CheckEmailInput_JSON, ByRef input As processAttachmentBus)

        For Each checkedRule As ruleCheck In tempReturn.rules

            For Each keyword As keywordInput In checkedRule.keywords

                If input.attachment.keywords.Contains(keyword.keyword) = False Then
                    input.attachment.keywords.Add(keyword.keyword)
                End If

            Next

        Next

    End Sub

    ''' <summary>
    ''' Runs the same extraction and rule matching synchronously on the calling thread, without
    ''' touching the tracker; errors are logged, not thrown.
    ''' </summary>
    Public Sub ProcessAttachmentNormal(ByVal Attachment As Object)

        Dim ol_throwaway As Outlook.Attachment = Nothing
        Dim scanTimer As Stopwatch = New Stopwatch
        Dim attachment_text As String = String.Empty
        Dim SearchString_text As String = String.Empty
        Dim tempReturn As API_CheckEmailInput_JSON = New API_CheckEmailInput_JSON
        Dim rules As List(Of API_rules) = New List(Of API_rules)
        Dim ruleUpdates As API_RuleSyncOutputUser = New API_RuleSyncOutputUser

        Dim addins As String = String.Empty

        createLogEntry(LogEntryType.TRACE, "thread", Thread.CurrentThread.ManagedThreadId, Nothing, "", "")

        Try

            If TypeOf Attachment Is Outlook.Attachment Then

                ol_throwaway = TryCast(Attachment, Outlook.Attachment)
                scanTimer.Start()
                createLogEntry(LogEntryType.TRACE, "temp location", CObj(ol_throwaway).GetTemporaryFilePath, Nothing, "", "")
                attachment_text = getAttachmentText(CObj(ol_throwaway).GetTemporaryFilePath())

                ruleUpdates = JsonConvert.DeserializeObject(Of API_RuleSyncOutputUser)(RulesDatabaseSerialised)

                regexAttachment(tempReturn, ruleUpdates.rule_updates, attachment_text)

                scanTimer.Stop()
                scanTimer.Reset()

            End If

        Catch ex As Exception
            createLogEntry(LogEntryType.ERR_, "general error", String.Empty, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Picks an extractor by lower-cased extension: Office formats go through an IFilter reader,
    ''' ".txt" is read directly, ".pdf" goes to getPdfFile, and anything else gives an empty string.
    ''' Exceptions are rethrown with their stack intact.
    ''' </summary>
    Public Function getAttachmentText(filename As String) As String

        Dim FileExtn As String
        Dim scanString As String = String.Empty
        Dim attachmentText As String = String.Empty

        Try
            ' LCase makes ".DOCX" match ".docx"; a name without an extension gives "" and falls to
            ' Case Else.
            FileExtn = LCase(IO.Path.GetExtension(filename))

            Select Case FileExtn

                Case ".docx"
                    attachmentText = getMStext(filename)
                    Exit Select

                Case ".pptx"
                    attachmentText = getMStext(filename)
                    Exit Select

                Case ".xlsx"
                    attachmentText = getMStext(filename)
                    Exit Select

                Case ".pdf"
                    attachmentText = getPdfFile(filename)
                    Exit Select

                Case ".txt"
                    attachmentText = My.Computer.FileSystem.ReadAllText(filename)
                    Exit Select

                Case Else
                    attachmentText = String.Empty

            End Select

        Catch ex As Exception

            Throw

        End Try

        Return attachmentText

    End Function

    Public Function getMStext(filename As String) As String
        ' Reads all text the filter yields in one call; Using disposes the reader whether
        ' ReadToEnd succeeds or throws.
        Using reader As IO.TextReader = New FilterReader(filename, "", False, True, False, FilterReaderTimeout.NoTimeout, -1)
            getMStext = reader.ReadToEnd()
        End Using
    End Function

    Public Function getPdfFile(fileName As String) As String
        Dim sb As New System.Text.StringBuilder()
        Return String.Empty
    End Function

    ''' <summary>
    ''' Builds one ruleCheck per distinct rule_id. For rules whose keyword trigger is activated,
    ''' each keyword becomes a regex and is tested against the text. A rule is added even when none
    ''' of its keywords matched.
    ''' </summary>
    Private Sub regexAttachment(ByRef tempReturn As API_CheckEmailInput_JSON, ByRef rules As List(Of API_rules), ByRef attachmentText As String)

        'Loops through the rules.
        Dim Fullkeyword As String
        Dim tempKeyword As String
        Dim tempRule As API_rules = New API_rules
        Dim tempRuleReturn As ruleCheck

        For loop_counter = 0 To (rules.Count - 1)

            tempRule = rules(loop_counter)
            tempRuleReturn = New ruleCheck
            tempRuleReturn.rule_id = tempRule.rule_id

            createLogEntry(LogEntryType.TRACE, "looping through rule", rules(loop_counter).rule_id, Nothing, "", "")

            If tempRule.triggers.keywords.activated Then

                Fullkeyword = String.Empty

                'Searches for keywords in the attachment text
                For Each keyword As String In tempRule.triggers.keywords.keywords

                    tempKeyword = String.Empty

                    ' Each "*" is swapped for a marker of letters and digits, which Regex.Escape
                    ' leaves as is, then the marker becomes \S+; "pass*word" becomes
                    ' "pass\S+word", matching "pass123word" but not "pass word".
                    If keyword.Contains("*") Then

                        tempKeyword = keyword.Replace("*", "7j1bfc4")
                        tempKeyword = Regex.Escape(tempKeyword)
                        tempKeyword = tempKeyword.Replace("7j1bfc4", "\S+")

                    Else

                        ' A keyword without a wildcard is escaped, so any regex syntax in it is
                        ' matched literally.
                        tempKeyword = Regex.Escape(keyword)

                    End If

                    ' When isAlphaNumeric accepts both the first and last character and substring
                    ' search is off, the keyword is bounded: "cat" becomes
                    ' "((\b|[0-9_])cat(\b|[0-9_]))", matching "cat" and "cat1" but not
                    ' "concatenate".
                    If isAlphaNumeric(Left(keyword, 1)) AndAlso isAlphaNumeric(Right(keyword, 1)) AndAlso (Not tempRule.triggers.keywords.search_substring) Then

                        tempKeyword = "((\b|[0-9_])" & tempKeyword & "(\b|[0-9_]))"

                    End If

                    regexSearchAttachment(tempRuleReturn, tempRule.triggers.keywords, tempKeyword, keyword, attachmentText)

                Next

            End If

            ' The first result for a rule_id wins; a later rule with the same ID is dropped.
            If tempReturn.rules.FindIndex(Function(x) x.rule_id = tempRule.rule_id) < 0 Then

                createLogEntry(LogEntryType.TRACE, "rule is relevant", tempRule.rule_id, Nothing, "", "")
                tempReturn.rules.Add(tempRuleReturn)
                createLogEntry(LogEntryType.TRACE, "added rule", tempRule.rule_id, Nothing, "", "")

            End If

            tempRuleReturn = Nothing

        Next

    End Sub

    ''' <summary>
    ''' Adds the original keyword text, not the pattern, with location "in_attachment_text" when the
    ''' pattern matches anywhere in the text, ignoring case and culture.
    ''' </summary>
    Public Sub regexSearchAttachment(ByRef tempRuleReturn As ruleCheck, ByRef tempKeywordData As keywordData, regexStr As String, keyword As String, ByRef attachmentText As String)

        Dim tempKeyword As keywordInput = New keywordInput

        ' Keywords are checked against attachment text only when the rule searches attachment
        ' content (the send check reads these keywords under the same setting).
        If tempKeywordData.search_attachment_content Then

            If Regex.IsMatch(attachmentText, regexStr, RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant) = True Then

                tempKeyword.keyword = keyword
                tempKeyword.location = "in_attachment_text"
                tempRuleReturn.keywords.Add(tempKeyword)
                createLogEntry(LogEntryType.TRACE, "added attachment text", keyword, Nothing, "", "")

            End If

        End If

    End Sub

    ''' <summary>
    ''' Shows a borderless 50 by 50 window and then docks an animated picture into it.
    ''' ProcessingGif_close must follow, and calling it without this first throws because processFrm
    ''' is Nothing.
    ''' </summary>
    Public Sub ProcessingGif_load(ByVal email As Outlook.MailItem)
        processFrm = New System.Windows.Forms.Form()
        processFrm.Height = 50
        processFrm.Width = 50
        processFrm.StartPosition = FormStartPosition.CenterParent
        processFrm.FormBorderStyle = FormBorderStyle.None
        processFrm.Show()

        Dim gifImage As New PictureBox()
        gifImage.Height = 45
        gifImage.Width = 45
        gifImage.Dock = DockStyle.Fill
        gifImage.Image = My.Resources.Resources.sync_now
        processFrm.Controls.Add(gifImage)
    End Sub

    Public Sub ProcessingGif_close()
        processFrm.Close()
        processFrm = Nothing
    End Sub

    ''' <summary>
    ''' Converts the Outlook attachment through the shared RDO session and reads its contents as a
    ''' byte array; any failure is logged and gives Nothing.
    ''' </summary>
    Public Function GetBytesFromAttachment(ByVal attachment As Outlook.Attachment) As Byte()
        Dim byteData As Byte() = Nothing
        Try
            Dim rdoAttach As Redemption.RDOAttachment = CType(MAPIManager.RdoSession.GetRDOObjectFromOutlookObject(attachment), Redemption.RDOAttachment)
            byteData = rdoAttach.AsArray
        Catch ex As Exception
            createLogEntry(LogEntryType.TRACE, "getting attachment bytes error", "", ex, "", "")
        Finally
        End Try

        Return byteData
    End Function

    ''' <summary>
    ''' Gets the attachment bytes from the cache folder file
    ''' </summary>
    Public Function GetBytesFromCachedFile(ByVal filename As String, ByVal path As String) As Byte()
        Dim byteData As Byte() = Nothing
        Try
            ' GetCachedFilePath returns an empty string when the folder is missing or on error;
            ' File.Exists is False for it, so those cases also return Nothing.
            Dim filePath As String = GetCachedFilePath(filename, path)
            createLogEntry(LogEntryType.TRACE, "The attachment file path", filePath, Nothing, "", "")
            If File.Exists(filePath) Then
                byteData = File.ReadAllBytes(filePath)
            Else
                createLogEntry(LogEntryType.TRACE, "Can't find the attached file in a cache folder.", "", Nothing, "", "")
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.TRACE, "getting attachment bytes error", "", ex, "", "")
        End Try

        Return byteData
    End Function

    ''' <summary>
    ''' Gets a cache folder file path; try to find the latest modified file that may match to our attachment:
    ''' if there are several files named the same way but with differnt stamps (e.g. attachment_name (1).attachment_ext)
    ''' </summary>
    Private Function GetCachedFilePath(filename As String, folderpath As String) As String
        Try
            Dim cacheFolderInfo = New DirectoryInfo(folderpath)
            If cacheFolderInfo.Exists Then
                ' For example "report.docx" gives the filter "report *", which matches "report
                ' (1).docx" and "report (2).docx". Only files with the same extension are kept,
                ' and "report.docx" itself is added when it exists.
                Dim filter = String.Format("{0} *", Path.GetFileNameWithoutExtension(filename))
                Dim plainFile As FileInfo = New FileInfo(Path.Combine(folderpath, filename))
                Dim filesNames As FileInfo() = cacheFolderInfo.GetFiles(filter, SearchOption.TopDirectoryOnly).Where(Function(f) String.Equals(f.Extension, Path.GetExtension(filename), StringComparison.OrdinalIgnoreCase)).Concat(If(plainFile.Exists, {plainFile}, New FileInfo() {})).ToArray()

                If filesNames.Any Then
                    ' Sorting by ascending LastWriteTime and taking the last item picks the most
                    ' recently written candidate.
                    Dim latestFile As FileInfo = filesNames.OrderBy(Function(f) f.LastWriteTime).LastOrDefault
                    Return Path.Combine(folderpath, latestFile.Name)
                Else
                    ' Reached only when no candidate exists, so this path names a missing file;
                    ' callers find that out with File.Exists.
                    Return Path.Combine(folderpath, filename)
                End If
            Else
                Return String.Empty
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.TRACE, "Error while getting the cached file path", "", ex, "", "")
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Looks only for the exact file name in CR_OutlookCacheFolderPath, with no numbered variants.
    ''' Position is at the end after the Write below, so readers must seek to 0 first; a missing
    ''' file gives Nothing.
    ''' </summary>
    Public Function getStreamFromCachedFolder(filename As String) As MemoryStream

        Dim stream As MemoryStream = Nothing
        Dim reader As BinaryReader = Nothing

        Try

            Dim filePath As String = Path.Combine(CR_OutlookCacheFolderPath, filename)

            createLogEntry(LogEntryType.TRACE, "The attachment file path", filePath, Nothing, "", "")

            If File.Exists(filePath) Then

                reader = New BinaryReader(File.OpenRead(filePath))

                ' CInt throws an OverflowException for files over Int32.MaxValue bytes, which the
                ' Catch turns into Nothing.
                Dim bytes() As Byte = reader.ReadBytes(CInt(reader.BaseStream.Length))

                stream = New MemoryStream(bytes, 0, bytes.Length)
                stream.Write(bytes, 0, bytes.Length)

            Else

                createLogEntry(LogEntryType.TRACE, "Can't find the attached file in a cache folder.", "", Nothing, "", "")

            End If

        Catch ex As Exception

            createLogEntry(LogEntryType.TRACE, "getting attachment stream error", "", ex, "", "")
            Return Nothing

        Finally

            If reader IsNot Nothing Then

                reader.Close()
                reader.Dispose()

            End If

        End Try

        Return stream

    End Function

    ''' <summary>
    ''' Wraps the attachment's bytes in a read-only stream positioned at 0; any failure gives
    ''' Nothing.
    ''' </summary>
    Public Function getStream(ByVal attachment As Redemption.RDOAttachment) As MemoryStream

        Dim stream As MemoryStream = Nothing
        Dim bytesAttch() As Byte = Nothing

        Try
            bytesAttch = CType(attachment.AsArray, Byte())

            stream = New MemoryStream(bytesAttch, False)
        Catch ex As Exception
            createLogEntry(LogEntryType.TRACE, "getting attachment stream error", "", ex, "", "")
            Return Nothing
        End Try

        Return stream

    End Function

    ''' <summary>
    ''' Compared with the first bytes of the data read as integers by BitConverter, in the machine's
    ''' byte order.
    ''' </summary>
    Private Const ZIP_LEAD_BYTES As Int32 = &H4034B50
    Private Const GZIP_LEAD_BYTES As UInt16 = &H8B1F

    ''' <summary>
    ''' Null data or data under 4 bytes gives False. ToArray copies the whole stream whatever its
    ''' Position, so the check does not depend on where a reader left it.
    ''' </summary>
    Private Function IsPkZipCompressedData(ByVal data As MemoryStream) As Boolean
        ' Read first four bytes of data to see if we have ZIP lead bytes, generally means starts with "PK"
        If (data Is Nothing) Then
            Return False
        End If
        If (data.Length < 4) Then Return False
        Dim enc As System.Text.Encoding = System.Text.Encoding.Default
        Dim content As String = enc.GetString(data.ToArray(), 0, 4)
        Return (System.BitConverter.ToInt32(data.ToArray(), 0) = ZIP_LEAD_BYTES)
    End Function


    ''' <summary>
    ''' Null data or data under 2 bytes gives False; otherwise the first two bytes are compared with
    ''' GZIP_LEAD_BYTES.
    ''' </summary>
    Private Function IsGZipCompressedData(ByVal data As MemoryStream) As Boolean
        If (data Is Nothing) Then
            Return False
        End If

        If (data.Length < 2) Then
            Return False
        End If
        ' Read first two bytes of data to see if we have GZIPLead bytes
        Dim enc As System.Text.Encoding = System.Text.Encoding.Default
        Dim content As String = enc.GetString(data.ToArray(), 0, 4)
        Return (System.BitConverter.ToUInt16(data.ToArray(), 0) = GZIP_LEAD_BYTES)
    End Function

    ''' <summary>
    ''' True when either signature matches; null data gives False because both flags keep their
    ''' default value.
    ''' </summary>
    Public Function IsCompressedData(ByVal data As MemoryStream) As Boolean

        Dim zipCompressed As Boolean
        Dim gZipCompressed As Boolean

        If data IsNot Nothing Then

            Try
                zipCompressed = IsPkZipCompressedData(data)

            Catch

                zipCompressed = False

            End Try

            Try
                ' Each check has its own Try, so an exception from either one counts as not
                ' compressed for that format.
                gZipCompressed = IsGZipCompressedData(data)

            Catch

                gZipCompressed = False

            End Try

        End If

        If (zipCompressed = False) Then
            Return gZipCompressed
        End If

        Return True

    End Function

    ''' <summary>
    ''' Opens the stream as a ZIP archive and stops at the first entry that uses encryption. Data
    ''' that ZipFile.Read cannot parse raises an exception that is not caught here.
    ''' </summary>
    Public Function isZipEncrypted(input As MemoryStream) As Boolean

        Dim zipEncrypted As Boolean = False

        Using zip As ZipFile = ZipFile.Read(input)

            For Each entry As ZipEntry In zip

                If entry.UsesEncryption Then

                    zipEncrypted = True
                    Exit For

                End If

            Next

        End Using

        Return zipEncrypted

    End Function

    ''' <summary>
    ''' Gives the same answer as isZipEncrypted, but counts every encrypted entry instead of
    ''' stopping at the first.
    ''' </summary>
    Public Function ZipUsesEncryption(ByVal input As MemoryStream) As Boolean

        Dim zipEncrypted As Boolean

        Using zip As ZipFile = ZipFile.Read(input)

            zipEncrypted = (From e As ZipEntry In zip.Entries
                           Where e.UsesEncryption).Count() > 0

        End Using

        Return zipEncrypted
    End Function

End Module
