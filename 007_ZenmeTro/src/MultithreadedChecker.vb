' Collects the parts of an outgoing RDO mail item into a checkEmailBus, sends the bus for a check,
' and shows the returned warnings to the user. It also posts the user's choices back, stamps the
' item and queues its upload. CheckEmail drives the sequence: GetSenderDetails, GetRecipients and
' GetAttachmentData fill the bus, then CallCheckEmail gets the raw result and CallUserResponse
' turns it into dialogs. AddSignature and the upload run last. State moves through the ByRef bus
' and the ByRef cancel and errorTrack flags, and module-level values such as UserName, CR_Token
' and Settings are read along the way. Dialogs are marshalled to the UI thread through
' WindowsAPIManager.UIContext under its SyncObject lock.
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Threading
Imports ZenmeTroAPI
Imports ZenmeTroAPI.af
Imports Newtonsoft.Json
Imports Redemption
Imports Zenbetra.API
Imports Zenbetra.API.Model.ApiInternal
Imports Zenbetra.Common.Extensions
Imports Zenbetra.Common.Logging
Imports Zenbetra.Common.Windows
Imports Zenbetra.MAPI
Imports Zenbetra.Outlook.Addin
Imports Zenbetra.Outlook.Filters

''' <summary>
''' Members here can run on the UI thread or on a background thread, and CheckEmail records which
''' one through processedLive. Every dialog is therefore sent through the UI context and never shown
''' directly from the calling thread.
''' </summary>
Module MultithreadedChecker
    ''' <summary>
    ''' Narrows a millisecond count to Integer for the timing fields. If CInt overflows (more than
    ''' Integer.MaxValue ms, about 24.8 days), the field gets -1 instead of an exception, so a -1 in
    ''' the timings means "did not fit" and not a real duration.
    ''' </summary>
    Public Function SetTime(ByRef time As Long) As Integer
        Dim ms As Integer = -1
        Try
            ms = CInt(time)
        Catch ex As Exception
            ms = -1
        End Try
        Return ms
    End Function

    ''' <summary>
    ''' Fills checkEmailInput.sender with the lowercased sender address, the sender name and any
    ''' sent-on-behalf address. Sources are tried in order and the first that passes isEmailAddress
    ''' wins. Every early Return still goes through the outer Finally, and that Finally is where the
    ''' bus fields are actually written. Errors are logged and never escape, so the caller always
    ''' gets some sender, possibly an empty one.
    ''' </summary>
    Public Sub GetSenderDetails(item As RDOMail, ByRef checkEmailInput As checkEmailBus)
        Dim senderAddress As String = String.Empty
        Dim senderName As String = String.Empty

        Dim sendOnBehalfOf_address As String = String.Empty
        Dim sendOnBehalfOf_name As String = String.Empty
        ' Keeps the most recent non-empty candidate even when it failed validation. Later sources
        ' overwrite earlier ones, and the value is used only as the last fallback when nothing
        ' validated.
        Dim alternateAddress As String = String.Empty
        Dim user As RDOAddressEntry = Nothing
        Try
            'Set the sent on behalf of email address
            Try
                ' The sent-on-behalf address is resolved first and on its own. If it fails, the
                ' error is only logged and the sender lookup below still runs.
                Dim sentOnBehalfOfEmailType As String = item.SentOnBehalfOfEmailType
                If Not String.IsNullOrWhiteSpace(sentOnBehalfOfEmailType) Then
                    Select Case sentOnBehalfOfEmailType
                        ' For an "EX" type, the address entry's SMTPAddress and Name are read and
                        ' then handed, with the session, to
                        ' RDOHelper.TryToRetrieveSmtpAddressUsingGAL.
                        Case "EX"
                            user = item.SentOnBehalfOf
                            If user IsNot Nothing Then
                                sendOnBehalfOf_address = user.SMTPAddress
                                sendOnBehalfOf_name = user.Name
                                RDOHelper.TryToRetrieveSmtpAddressUsingGAL(sendOnBehalfOf_address, sendOnBehalfOf_name, MAPIManager.RdoSession)
                            End If

                        ' Any other non-blank type uses the item's own sent-on-behalf address and
                        ' name exactly as stored.
                        Case Else
                            sendOnBehalfOf_address = item.SentOnBehalfOfEmailAddress
                            sendOnBehalfOf_name = item.SentOnBehalfOfName
                    End Select
                End If
            Catch ex As Exception
                ' Error getting send_on_behalf
                createLogEntry(LogEntryType.ERROR, "Error getting send_on_behalf", "", ex)
            End Try

            ' When the item has no SenderEmailType, the sender is looked up through the profile's
            ' accounts. A string property is read from the item and compared with each account's
            ' SendStamp, and the matching account's CurrentUser supplies the address and name.
            If item.SenderEmailType Is Nothing Then
                Dim proxySendStamp As String = item("http://schemas.microsoft.com/mapi/proptag/0x0E28001F")
                If Not String.IsNullOrWhiteSpace(proxySendStamp) Then

                    Dim allAcc As RDOAccounts = Nothing
                    Dim account As RDOAccount = Nothing
                    Dim objAddressEntry As RDOAddressEntry = Nothing
                    Try

                        allAcc = MAPIManager.RdoSession.Accounts
                        ' RDO collections are 1-based, so the index runs from 1 to Count
                        ' inclusive.
                        For i = 1 To allAcc.Count
                            account = allAcc.Item(i)
                            If account IsNot Nothing Then
                                If account.SendStamp = proxySendStamp Then
                                    objAddressEntry = account.CurrentUser
                                    If objAddressEntry IsNot Nothing Then

                                        senderAddress = objAddressEntry.SMTPAddress
                                        senderName = objAddressEntry.Name

                                        ' A valid address ends the method here. The inner Finally
                                        ' still releases the account objects, and the outer
                                        ' Finally writes the sender fields.
                                        If isEmailAddress(senderAddress) Then
                                            Return
                                        End If
                                        If objAddressEntry IsNot Nothing Then objAddressEntry.ReleaseComObject()
                                    End If
                                End If
                                ' An account that did not match, or whose user had no valid
                                ' address, is released before the next index is fetched.
                                account.ReleaseComObject()
                            End If
                        Next
                    Catch ex As Exception
                        'getting the sender email address
                        createLogEntry(LogEntryType.ERROR, "Error getting the sender email address when SenderEmailType is NULL", "", ex)
                    Finally
                        If objAddressEntry IsNot Nothing Then
                            objAddressEntry.ReleaseComObject()
                        End If
                        If account IsNot Nothing Then
                            account.ReleaseComObject()
                        End If
                        If allAcc IsNot Nothing Then
                            allAcc.ReleaseComObject()
                        End If
                    End Try
                End If
            End If

            ' A Nothing SenderEmailType compares as an empty string, so it is not "EX". An item
            ' that came through the account search without a valid address therefore continues
            ' down the Else branch below.
            If item.SenderEmailType = "EX" Then
                Try
                    ' The Sender address entry's SMTPAddress is tried first. Any non-empty value
                    ' is also kept in alternateAddress, in case nothing validates.
                    user = item.Sender
                    If user IsNot Nothing Then
                        senderAddress = user.SMTPAddress
                        senderName = user.Name
                    End If

                    If Not String.IsNullOrEmpty(senderAddress) Then
                        alternateAddress = senderAddress
                    End If

                    'Check that the address returned is a valid SMTP address
                    'By default Outlook will first try to retrieve the senders email address via Exchange using an EX address type, 
                    'but if Exchange does not provide an EX address or in the case of additional Exchange Sender Addresses that 
                    'do not have EX address, Zenbetra will only check that the address is an SMTP address to determine validity.
                    If isEmailAddress(senderAddress) Then
                        createLogEntry(LogEntryType.DEBUG, "Got user.Address", senderAddress)
                        Return
                    Else
                        createLogEntry(LogEntryType.DEBUG, "user.Address not valid", senderAddress)
                        senderAddress = String.Empty
                        senderName = String.Empty
                    End If
                    ' The SMTPAddress failed validation, so SenderEmailAddress is taken instead
                    ' and passed, with the cleared name, through the GAL helper. Whatever is in
                    ' senderEmailAddress afterwards becomes the sender address without a further
                    ' isEmailAddress check.
                    If String.IsNullOrWhiteSpace(senderAddress) Then
                        Dim senderEmailAddress As String = item.SenderEmailAddress
                        RDOHelper.TryToRetrieveSmtpAddressUsingGAL(senderEmailAddress, senderName, MAPIManager.RdoSession)
                        senderAddress = senderEmailAddress
                    End If
                Catch ex As Exception
                    senderAddress = String.Empty
                    createLogEntry(LogEntryType.ERROR, "SMTPAddress", "", ex)
                End Try
            Else
                ' Non-EX senders try four sources in a fixed order: SenderEmailAddress, then three
                ' string properties read from the item. Each source must pass isEmailAddress; a
                ' failure clears both address and name before the next source is tried. Only the
                ' first source sets a name, so a sender found through a property is reported with
                ' an empty name.
                Try
                    senderAddress = item.SenderEmailAddress
                    senderName = item.SenderName
                    If Not String.IsNullOrEmpty(senderAddress) Then
                        alternateAddress = senderAddress
                    End If

                    'Check that the address returned is a valid SMTP address
                    If isEmailAddress(senderAddress) Then
                        createLogEntry(LogEntryType.DEBUG, "Got item.SenderEmailAddress", senderAddress)
                        Return
                    Else
                        createLogEntry(LogEntryType.DEBUG, "item.SenderEmailAddress not valid", senderAddress)
                        senderAddress = String.Empty
                        senderName = String.Empty
                    End If
                Catch ex As Exception
                    createLogEntry(LogEntryType.ERROR, "item.SenderEmailAddress", "", ex)
                    senderAddress = String.Empty
                    senderName = String.Empty
                End Try
                ' Second source: a named string property read from the item. It is validated
                ' exactly like the first source.
                Try
                    senderAddress = item("http://schemas.microsoft.com/mapi/id/{00062008-0000-0000-C000-000000000046}/8580001F")
                    If Not String.IsNullOrEmpty(senderAddress) Then
                        alternateAddress = senderAddress
                    End If

                    'Check that the address returned is a valid SMTP address
                    If isEmailAddress(senderAddress) Then
                        createLogEntry(LogEntryType.DEBUG, "Got propertyAcc.GetProperty", senderAddress)
                        Return
                    Else
                        createLogEntry(LogEntryType.DEBUG, "propertyAcc.GetProperty not valid", senderAddress)
                        senderAddress = String.Empty
                        senderName = String.Empty
                    End If
                Catch ex As Exception
                    senderAddress = String.Empty
                End Try
                ' Third source: a tagged string property. A non-empty value replaces the fallback
                ' candidate even when it is invalid.
                Try
                    senderAddress = item("http://schemas.microsoft.com/mapi/proptag/0x5D0A001F")
                    If Not String.IsNullOrEmpty(senderAddress) Then
                        alternateAddress = senderAddress
                    End If

                    'Check that the address returned is a valid SMTP address
                    If isEmailAddress(senderAddress) Then
                        createLogEntry(LogEntryType.DEBUG, "Got propertyAcc.GetProperty", senderAddress)
                        Return
                    Else
                        createLogEntry(LogEntryType.DEBUG, "propertyAcc.GetProperty not valid", senderAddress)
                        senderAddress = String.Empty
                        senderName = String.Empty
                    End If
                Catch ex As Exception
                    senderAddress = String.Empty
                    senderName = String.Empty
                End Try
                ' Fourth and last source. If it also fails, control reaches the fallback below
                ' with whatever alternateAddress holds.
                Try
                    senderAddress = item("http://schemas.microsoft.com/mapi/proptag/0x5D0B001F")
                    If Not String.IsNullOrEmpty(senderAddress) Then
                        alternateAddress = senderAddress
                    End If

                    'Check that the address returned is a valid SMTP address
                    If isEmailAddress(senderAddress) Then
                        createLogEntry(LogEntryType.DEBUG, "Got propertyAcc.GetProperty", senderAddress)
                        Return
                    Else
                        createLogEntry(LogEntryType.DEBUG, "propertyAcc.GetProperty not valid", senderAddress)
                        senderAddress = String.Empty
                        senderName = String.Empty
                    End If
                Catch ex As Exception
                    senderAddress = String.Empty
                    senderName = String.Empty
                End Try
            End If


            ' Uses the last non-empty candidate when nothing validated. Example:
            ' SenderEmailAddress returns "abc", which fails isEmailAddress, and all three property
            ' reads throw; senderAddress is then "" and alternateAddress is "abc", so
            ' sender.address becomes "abc".
            If senderAddress = String.Empty AndAlso alternateAddress <> String.Empty Then
                senderAddress = alternateAddress
                createLogEntry(LogEntryType.WARNING, "setting senderAddress as temp_sender_address", alternateAddress)
            End If

        Catch ex As Exception
            createLogEntry(LogEntryType.ERROR, "General error getting senderAddress", "", ex)
        Finally
            ' This Finally runs after every Return and every caught error above. That is why the
            ' bus is filled here rather than at the end of the Try.
            If user IsNot Nothing Then
                user.ReleaseComObject()
            End If

            Try
                'Add the name and sent on behalf if needed
                If isEmailAddress(sendOnBehalfOf_address) Then
                    createLogEntry(LogEntryType.WARNING, "Got sendOnBehalf_address", sendOnBehalfOf_address)

                    If sendOnBehalfOf_address = senderAddress Then
                        createLogEntry(LogEntryType.WARNING, "The Sender and SentOnbehalfOf addresses are equal")
                        ' When the two addresses are equal, the on-behalf field is cleared, so the
                        ' mail is not reported as sent on behalf of its own sender.
                        checkEmailInput.sender.send_on_behalf_of = String.Empty
                        checkEmailInput.sender.address = LCase(senderAddress)
                        checkEmailInput.sender.name = senderName
                    Else
                        createLogEntry(LogEntryType.WARNING, "The Sender and SentOnbehalfOf addresses are not equal")
                        checkEmailInput.sender.send_on_behalf_of = LCase(sendOnBehalfOf_address)
                        checkEmailInput.sender.name = senderName
                        checkEmailInput.sender.address = LCase(senderAddress)
                    End If
                Else
                    ' Without a valid on-behalf address, send_on_behalf_of is left as the bus
                    ' already had it. Only address and name are written.
                    createLogEntry(LogEntryType.WARNING, "Got the sender address: " & senderAddress & " | no sendOnBehalf_address")
                    checkEmailInput.sender.address = LCase(senderAddress)
                    checkEmailInput.sender.name = senderName
                End If
            Catch ex As Exception
                createLogEntry(LogEntryType.ERROR, "A general error while comparing sender and sent on behalf addresses.", "", ex)
            End Try
        End Try

    End Sub
    ''' <summary>
    ''' Returns a display name for the sender and never throws. The first pass takes
    ''' SentOnBehalfOfName when the item has a SentOnBehalfOf entry; otherwise it takes the EX
    ''' sender entry's name, or the session's current user's name if that entry is missing;
    ''' otherwise it takes SenderName. A blank or failed first pass falls back to item.SenderName,
    ''' and an empty string is returned when every source fails.
    ''' </summary>
    Public Function GetSenderName(item As RDOMail) As String
        Dim senderName As String = String.Empty
        Dim user_ex As RDOAddressEntry = Nothing
        Try
            Try
                ' The presence of a SentOnBehalfOf entry is enough to choose the on-behalf name,
                ' whatever the item's sender type.
                user_ex = item.SentOnBehalfOf
                If user_ex IsNot Nothing Then

                    senderName = item.SentOnBehalfOfName
                ElseIf item.SenderEmailType = "EX" Then

                    user_ex = item.Sender
                    If user_ex IsNot Nothing Then
                        senderName = user_ex.Name
                    Else
                        ' When an EX item has no Sender entry, the current session user's name
                        ' stands in for the sender.
                        user_ex = MAPIManager.RdoSession.CurrentUser
                        senderName = user_ex.Name
                    End If
                Else
                    senderName = item.SenderName
                End If

                If Not String.IsNullOrWhiteSpace(senderName) Then
                    Return senderName
                End If
            Catch ex As Exception
                createLogEntry(LogEntryType.ERROR, "item.SenderName", "", ex)
            End Try
            ' Second chance: the plain SenderName covers a blank name from the first pass, or one
            ' that threw.
            Try
                senderName = item.SenderName
                If Not String.IsNullOrWhiteSpace(senderName) Then
                    Return senderName
                End If
            Catch ex As Exception
                createLogEntry(LogEntryType.ERROR, "item.SenderName", "", ex)
                senderName = String.Empty
            End Try

            Return senderName
        Catch ex As Exception
            Return senderName
        Finally
            If user_ex IsNot Nothing Then
                user_ex.ReleaseComObject()
            End If

        End Try
    End Function


    ''' <summary>
    ''' Recursively flattens an address entry into SMTP addresses appended to recipients, skipping
    ''' exact duplicates. DisplayType 0 or 5 adds the entry's own address, 1 walks GetDistList
    ''' members, 11 walks Members, and any other value adds nothing. The Finally releases
    ''' addressEntry itself, so a caller must not use the entry it passed once this returns.
    ''' </summary>
    Public Sub GetSMTPAddresses(ByVal addressEntry As RDOAddressEntry, ByRef recipients As List(Of String))

        Dim pRDOAddressEntry As RDOAddressEntry = Nothing
        Dim pRDODistListItem As RDODistListItem = Nothing
        Dim pRDOAddressEntries As RDOAddressEntries = Nothing

        Try
            If addressEntry.DisplayType = 0 Or addressEntry.DisplayType = 5 Then
                Dim this_address = addressEntry.SMTPAddress
                If this_address.Contains("@") Then this_address = Trim(LCase(this_address))
                If (Not recipients.Contains(this_address)) Then recipients.Add(this_address)
            End If

            If addressEntry.DisplayType = 1 Then

                ' Entries of DisplayType 1 are expanded through their distribution list object; if
                ' GetDistList returns Nothing, nothing is added for the entry.
                pRDODistListItem = addressEntry.GetDistList

                If pRDODistListItem IsNot Nothing Then
                    pRDOAddressEntries = pRDODistListItem.Members

                    For idx = 1 To pRDOAddressEntries.Count
                        pRDOAddressEntry = pRDOAddressEntries.Item(idx)
                        ' Each member is expanded by the same rules, so a list nested inside a
                        ' list is flattened into the same recipients list in member order.
                        GetSMTPAddresses(pRDOAddressEntry, recipients)
                        If pRDOAddressEntry IsNot Nothing Then

                            Marshal.ReleaseComObject(pRDOAddressEntry)
                            pRDOAddressEntry = Nothing
                        End If
                    Next

                End If
            End If

            If addressEntry.DisplayType = 11 Then

                ' DisplayType 11 entries are expanded directly through the entry's Members
                ' collection, again recursing into each member.
                pRDOAddressEntries = addressEntry.Members

                If pRDOAddressEntries IsNot Nothing Then
                    For idx = 1 To pRDOAddressEntries.Count
                        pRDOAddressEntry = pRDOAddressEntries.Item(idx)
                        GetSMTPAddresses(pRDOAddressEntry, recipients)
                        If pRDOAddressEntry IsNot Nothing Then
                            Marshal.ReleaseComObject(pRDOAddressEntry)
                            pRDOAddressEntry = Nothing
                        End If
                    Next
                End If

            End If


        Catch ex As Exception
            ' A failure part-way keeps the addresses already added, because recipients is the
            ' caller's list and is appended to in place.
            createLogEntry(LogEntryType.ERROR, "general error", "", ex)
        Finally
            If pRDOAddressEntry IsNot Nothing Then

                Marshal.ReleaseComObject(pRDOAddressEntry)
                pRDOAddressEntry = Nothing
            End If
            If pRDOAddressEntries IsNot Nothing Then
                Marshal.ReleaseComObject(pRDOAddressEntries)
                pRDOAddressEntries = Nothing
            End If

            If addressEntry IsNot Nothing Then
                Marshal.ReleaseComObject(addressEntry)
                addressEntry = Nothing
            End If
            If pRDOAddressEntry IsNot Nothing Then
                Marshal.ReleaseComObject(pRDOAddressEntry)
                pRDOAddressEntry = pRDOAddressEntry
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Wraps GetSMTPAddresses for a message recipient. A Nothing list is replaced with a new one,
    ''' which the caller sees because recipients is ByRef. Errors are logged, and the list keeps
    ''' whatever was added before the failure.
    ''' </summary>
    Public Sub GetDLUsers(ByVal recipient As RDORecipient, ByRef recipients As List(Of String))
        Try
            If recipients Is Nothing Then recipients = New List(Of String)()
            GetSMTPAddresses(recipient.AddressEntry, recipients)
        Catch ex As Exception
            createLogEntry(LogEntryType.ERROR, "general error", "", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Walks mail.Recipients once and builds two views on the bus. ai_recipients gets one
    ''' newRecipient per recipient with a non-empty SMTP address. rb_recipients is keyed by address
    ''' and holds To/Cc/Bcc flags plus list markers. With expandGroups, a list recipient is stored
    ''' with is_dl and its members are added with in_dl, taking the list's flags. Addresses seen
    ''' more than once merge their flags by OR. The method also sets recip_count and has_DL and
    ''' appends the loop time to timerStr.
    ''' </summary>
    Public Sub GetRecipients(ByRef mail As RDOMail, ByRef checkEmailInput As checkEmailBus, ByRef timerStr As String, Optional expandGroups As Boolean = False)
        Dim recipients As New List(Of String)
        Dim newRecipient As newRecipient
        Dim newRecipientRB As rb_recipient
        Dim memberRecipientRB As rb_recipient
        Dim newDlRecipientRB As rb_recipient
        Dim recipientsLDAP As List(Of String)

        Dim getSearchRecips As RDOAddressEntry = Nothing
        Dim RDORecipients As RDORecipients = Nothing
        Dim recipient As RDORecipient = Nothing
        Dim temp_address As String = String.Empty
        Dim temp_name As String = String.Empty


        Dim timerInt As New Stopwatch()
        Dim subTimerInt As New Stopwatch()
        Dim recipIndex As Integer = 0

        '' this loops through the recipeient once and adds them all to the checkEmail bus
        createLogEntry(LogEntryType.WARNING, "GetRecipients start")

        Dim DL_found As Boolean = False
        Try
            RDORecipients = mail.Recipients

            timerInt.Start()
            ' recip_count counts every recipient, including ones later skipped for a missing entry
            ' or an empty address, so it can be larger than ai_recipients.Count.
            checkEmailInput.recip_count = RDORecipients.Count

            For recipIndex = 1 To RDORecipients.Count
                Try

                    DL_found = False
                    ' The recipient and its entry are released in the inner Finally before the
                    ' next index is fetched, so at most one pair is alive at a time.
                    recipient = RDORecipients.Item(recipIndex)
                    getSearchRecips = recipient.AddressEntry

                    If getSearchRecips IsNot Nothing Then

                        newRecipient = New newRecipient
                        newRecipientRB = New rb_recipient

                        newRecipient.address = getSearchRecips.SMTPAddress
                        newRecipient.name = recipient.Name
                        newRecipient.recipient_type = recipient.Type
                        newRecipient.similar_addresses = New List(Of similarRecipient)

                        newRecipientRB.address = newRecipient.address

                        ' Type 1, 2 and 3 set is_to, is_cc and is_bcc. Any other Type leaves all
                        ' three False.
                        If recipient.Type = 1 Then newRecipientRB.is_to = True
                        If recipient.Type = 2 Then newRecipientRB.is_cc = True
                        If recipient.Type = 3 Then newRecipientRB.is_bcc = True

                        createLogEntry(LogEntryType.DEBUG, "recipient", newRecipient.address)

                        If Not String.IsNullOrEmpty(newRecipient.address) Then
                            If Not checkEmailInput.ai_recipients.Contains(newRecipient) Then
                                checkEmailInput.ai_recipients.Add(newRecipient)
                                createLogEntry(LogEntryType.DEBUG, "added to newRecipients recipient", newRecipient.address)
                            End If

                            ' DisplayType 1 or 5 marks the recipient as a list. Each read is
                            ' guarded separately, so a property that throws counts as "not a list"
                            ' rather than ending the recipient.
                            Try
                                DL_found = (recipient.DisplayType = 1)
                            Catch ex As Exception
                                DL_found = False
                            End Try

                            Try
                                If Not DL_found Then DL_found = (recipient.DisplayType = 5)
                            Catch ex As Exception
                                DL_found = False
                            End Try

                            ' has_DL is set for any list recipient, whether or not expansion is
                            ' on.
                            If DL_found Then
                                checkEmailInput.has_DL = True
                            End If

                            If expandGroups Then
                                If DL_found Then

                                    recipientsLDAP = New List(Of String)

                                    ' The list's own address stays in rb_recipients flagged is_dl.
                                    ' If the same list already appears, for example on both To and
                                    ' Cc, its flags are ORed into the stored entry.
                                    If Not checkEmailInput.rb_recipients.ContainsKey(newRecipientRB.address) Then
                                        newRecipientRB.is_dl = True
                                        checkEmailInput.rb_recipients.Add(newRecipientRB.address, newRecipientRB)
                                        createLogEntry(LogEntryType.DEBUG, "added to newRecipients recipient 2", newRecipient.address)
                                    Else
                                        newDlRecipientRB = checkEmailInput.rb_recipients.Item(newRecipient.address)
                                        If newRecipientRB.is_to Then newDlRecipientRB.is_to = True
                                        If newRecipientRB.is_cc Then newDlRecipientRB.is_cc = True
                                        If newRecipientRB.is_bcc Then newDlRecipientRB.is_bcc = True
                                        newDlRecipientRB.is_dl = True
                                        ' The modified entry is assigned back into the dictionary,
                                        ' which keeps the change whether rb_recipient is a class
                                        ' or a structure.
                                        checkEmailInput.rb_recipients.Item(newRecipient.address) = newDlRecipientRB
                                        newDlRecipientRB = Nothing
                                    End If

                                    Try
                                        Dim ldaphelper As New LDAPHelper()
                                        'Find recipients in the DL
                                        recipientsLDAP = Checker.ProcessLDAPAddresses(ldaphelper, newRecipientRB.address, newRecipient.name).ToList

                                        createLogEntry(LogEntryType.INFO, "recpipients in DL group", recipientsLDAP.Count)

                                        If recipientsLDAP.Count = 0 Then
                                            createLogEntry(LogEntryType.WARNING, "0 results in AD, switching to Outlook's Data")
                                            GetDLUsers(recipient, recipientsLDAP)
                                        End If

                                    Catch ex As Exception
                                        GetDLUsers(recipient, recipientsLDAP)
                                    End Try

                                    ' Each member takes the list's To/Cc/Bcc flags. A member
                                    ' already stored, for example also a direct To recipient, only
                                    ' gains flags by OR; its is_dl and in_dl values stay as first
                                    ' stored.
                                    For Each recip In recipientsLDAP

                                        memberRecipientRB = New rb_recipient

                                        memberRecipientRB.address = recip
                                        memberRecipientRB.in_dl = True
                                        memberRecipientRB.is_dl = False
                                        memberRecipientRB.is_to = newRecipientRB.is_to
                                        memberRecipientRB.is_cc = newRecipientRB.is_cc
                                        memberRecipientRB.is_bcc = newRecipientRB.is_bcc

                                        If Not checkEmailInput.rb_recipients.ContainsKey(memberRecipientRB.address) Then
                                            checkEmailInput.rb_recipients.Add(memberRecipientRB.address, memberRecipientRB)
                                            createLogEntry(LogEntryType.DEBUG, "added to newRecipients recipient 2", memberRecipientRB.address)
                                        Else
                                            newDlRecipientRB = checkEmailInput.rb_recipients.Item(memberRecipientRB.address)
                                            If memberRecipientRB.is_to Then newDlRecipientRB.is_to = True
                                            If memberRecipientRB.is_cc Then newDlRecipientRB.is_cc = True
                                            If memberRecipientRB.is_bcc Then newDlRecipientRB.is_bcc = True
                                            checkEmailInput.rb_recipients.Item(memberRecipientRB.address) = newDlRecipientRB
                                            newDlRecipientRB = Nothing
                                        End If
                                    Next
                                    ' Jumps past the plain add below, so an expanded list is not
                                    ' stored a second time as an ordinary entry.
                                    GoTo FinishLoop
                                End If
                            End If

                            ' Non-list recipients, and lists when expandGroups is False, are
                            ' stored here. A list stored this way does not get is_dl.
                            If Not checkEmailInput.rb_recipients.ContainsKey(newRecipientRB.address) Then
                                checkEmailInput.rb_recipients.Add(newRecipientRB.address, newRecipientRB)
                                createLogEntry(LogEntryType.DEBUG, "added to newRecipients recipient 2", newRecipient.address)
                            Else
                                newDlRecipientRB = checkEmailInput.rb_recipients.Item(newRecipient.address)
                                If newRecipientRB.is_to Then newDlRecipientRB.is_to = True
                                If newRecipientRB.is_cc Then newDlRecipientRB.is_cc = True
                                If newRecipientRB.is_bcc Then newDlRecipientRB.is_bcc = True
                                checkEmailInput.rb_recipients.Item(newRecipient.address) = newDlRecipientRB
                                newDlRecipientRB = Nothing
                            End If
FinishLoop:
                        End If

                        newRecipient = Nothing
                        newRecipientRB = Nothing
                    Else
                        '' log something here
                        createLogEntry(LogEntryType.CRITICAL, "Address entry nothing", "")
                    End If
                Catch ex As Exception
                    ' A failure on one recipient is logged and the loop moves on to the next
                    ' index. Its partial data may already be on the bus.
                    createLogEntry(LogEntryType.ERROR, "recipient error", "", ex)
                Finally
                    If recipient IsNot Nothing Then
                        Marshal.ReleaseComObject(recipient)
                        recipient = Nothing
                    End If
                    If getSearchRecips IsNot Nothing Then
                        Marshal.ReleaseComObject(getSearchRecips)
                        getSearchRecips = Nothing
                    End If
                End Try
            Next
            timerInt.Stop()
            ' Loop time is added to timerStr only when the whole loop finishes without reaching
            ' the outer Catch.
            timerStr = timerStr & "  loop through recipients: " & timerInt.Elapsed.TotalMilliseconds & vbNewLine
            timerInt.Reset()

        Catch ex As Exception
            createLogEntry(LogEntryType.ERROR, "general error", "", ex)
        Finally
            ' Cleans up the collection, plus any recipient or entry left over when the outer Try
            ' ended mid-iteration.
            If RDORecipients IsNot Nothing Then
                Marshal.ReleaseComObject(RDORecipients)
                RDORecipients = Nothing
            End If
            If recipient IsNot Nothing Then
                Marshal.ReleaseComObject(recipient)
                recipient = Nothing
            End If
            If getSearchRecips IsNot Nothing Then
                Marshal.ReleaseComObject(getSearchRecips)
                getSearchRecips = Nothing
            End If
            newRecipient = Nothing
            timerInt = Nothing
            recipIndex = 0

        End Try

    End Sub

    ''' <summary>
    ''' Builds one attachment record for each attachment whose name does not look like an image or
    ''' .ics file. Each record holds the lowercased file name and extension, the content bytes, a
    ''' new GUID, the size in megabytes and an is_enc flag. Records go to emailAttachments and their
    ''' sizes are added to attachmentTotalSize. Per-attachment errors are logged and that attachment
    ''' is skipped.
    ''' </summary>
    Private Sub GetAttachmentData(item As RDOMail, ByRef checkEmailInput As checkEmailBus)
        Dim attachments As RDOAttachments = Nothing
        Dim attachment As RDOAttachment = Nothing
        Dim attStream As MemoryStream = Nothing

        Try
            attachments = item.Attachments
            If attachments.Count > 0 Then

                Dim attachment_count As Integer = 0
                Dim attachment_name As String = String.Empty

                For i = 1 To attachments.Count
                    Try

                        attachment = attachments.Item(i)
                        Try
                            attachment_name = String.Empty
                            ' The name is read from a string property and lowercased for the
                            ' filter. If the read fails, the name stays empty, and an empty name
                            ' always passes the filter below.
                            attachment_name = LCase(attachment.Fields("http://schemas.microsoft.com/mapi/proptag/0x3712001E"))

                            createLogEntry(LogEntryType.WARNING, "attachment name", attachment_name)

                        Catch ex As Exception
                            attachment_name = String.Empty
                            createLogEntry(LogEntryType.CRITICAL, "getting attachment error", "", ex)
                        End Try

                        ' The filter uses Contains, not EndsWith. "photo.jpg.zip" is skipped as an
                        ' image, and ".tif" also matches ".tiff".
                        If attachment_name = String.Empty OrElse (
                            Not attachment_name.Contains(".jpg") _
                            AndAlso Not attachment_name.Contains(".png") _
                            AndAlso Not attachment_name.Contains(".jpeg") _
                            AndAlso Not attachment_name.Contains(".ics") _
                            AndAlso Not attachment_name.Contains(".bmp") _
                            AndAlso Not attachment_name.Contains(".tif") _
                            AndAlso Not attachment_name.Contains(".gif")) Then

                            Dim newAttachment As New attachment
                            ' The stored name always comes from FileName, even when the property
                            ' name was used for filtering.
                            newAttachment.name = LCase(attachment.FileName)

                            ' When the property name was empty, FileName or else DisplayName is
                            ' used as the key for the cache lookup below.
                            If String.IsNullOrWhiteSpace(attachment_name) Then
                                If Not String.IsNullOrWhiteSpace(attachment.FileName) Then
                                    attachment_name = attachment.FileName
                                ElseIf Not String.IsNullOrWhiteSpace(attachment.DisplayName) Then
                                    attachment_name = attachment.DisplayName
                                End If
                            End If

                            ' In online Exchange mode the content is first looked up in the cached
                            ' folder by name, and read from the attachment only if not found.
                            ' Other modes read the attachment directly. The stream can end up
                            ' Nothing.
                            If MAPIManager.RdoSession.ExchangeConnectionMode = rdoExchangeConnectionMode.olOnline Then


                                attStream = AttachmentScanning.getStreamFromCachedFolder(attachment_name)
                                If attStream Is Nothing Then attStream = AttachmentScanning.getStream(attachment)
                            Else
                                attStream = AttachmentScanning.getStream(attachment)
                            End If

                            newAttachment.extension = LCase(Path.GetExtension(attachment.FileName))
                            ' The attachment's content and an id for the foundation scan, as the Outlook-item check gives them.
                            newAttachment.bytes = attStream?.ToArray()
                            newAttachment.id = Guid.NewGuid().ToString()
                            ' Size is bytes divided by 1,000,000 (decimal megabytes), so 2,500,000
                            ' bytes gives 2.5.
                            newAttachment.size = attachment.Size / 1000000

                            Try

                                'Test for ZIP files
                                If Not Syncing.msFileTypes.Any(Function(x) newAttachment.name.Contains(x)) AndAlso AttachmentScanning.IsCompressedData(attStream) Then
                                    newAttachment.is_enc = AttachmentScanning.ZipUsesEncryption(attStream)
                                ElseIf newAttachment.extension = ".pdf" Then
                                    newAttachment.is_enc = AttachmentTest.isPasswordProtectedPDF(attStream)
                                Else
                                    newAttachment.is_enc = AttachmentTest.IsPasswordProtected(attStream)
                                End If
                            Catch ex As Exception
                                createLogEntry(LogEntryType.DEBUG, "error checking attachment encryption", "", ex)
                                ' If any check throws, the attachment is recorded as not encrypted
                                ' and still added.
                                newAttachment.is_enc = False
                            End Try

                            checkEmailInput.emailAttachments.Add(newAttachment)
                            checkEmailInput.attachmentTotalSize += CSng(attachment.Size / 1000000)
                            attachment_count += 1

                            newAttachment = Nothing
                        End If

                    Catch ex As Exception
                        createLogEntry(LogEntryType.ERROR, "looping attachments", "", ex)

                    Finally
                        ' Each attachment is released before the next is fetched, whether or not
                        ' it was added.
                        If attachment IsNot Nothing Then
                            Marshal.ReleaseComObject(attachment)
                        End If
                        attachment = Nothing
                    End Try
                Next
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.ERROR, "general error", "", ex)
        Finally
            If attachments IsNot Nothing Then Marshal.ReleaseComObject(attachments)
            attachments = Nothing
            If attachment IsNot Nothing Then Marshal.ReleaseComObject(attachment)
            attachment = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' Returns a string property of the item used as the reply-to value. An empty string is
    ''' returned when reading it throws.
    ''' </summary>
    Public Function GetReplyTo(ByVal item As RDOMail) As String
        Dim replyTo As String = String.Empty
        Try
            replyTo = item.Fields("http://schemas.microsoft.com/mapi/proptag/0x1042001F")
        Catch ex As Exception
            replyTo = String.Empty
        End Try
        Return replyTo
    End Function

    ''' <summary>
    ''' Shows one three-choice dialog when the check could not get a result. The wording depends on
    ''' whether an internet connection is detected. Returns True with cancel unchanged for "Yes"
    ''' (check again), True with cancel set for "No" (go back to the draft), and False for "Add"
    ''' (send unchecked) or any other selection. Every Select branch returns, so one call shows one
    ''' dialog; CallCheckEmail does the repeating.
    ''' </summary>
    Public Function ShowRetryMessage(ByRef cancel As Boolean, retryCount As Integer, retryLimit As Integer, checkEmailInput As checkEmailBus) As Boolean
        Dim user_response As String = String.Empty
        Dim retryBox As RuleWarningMsgBox = Nothing
        Dim overallTimeOut As Boolean

        Dim entryIDString As String = String.Empty
        Dim storeIDString As String = String.Empty
        Dim title As String = String.Empty
        Dim bodyText As String = String.Empty

        entryIDString = checkEmailInput.entryID
        storeIDString = checkEmailInput.storeID
        ' processedLive picks how the owner window is found. A check running on the UI thread uses
        ' the active window. A background check passes the item's entry and store IDs to
        ' COMHelper.ShowMessage.
        overallTimeOut = checkEmailInput.processedLive

        Try
            Do While user_response = String.Empty

                'This function is called by a task so it's able to know that we do not have internet connction, so we display a different message

                If NetworkConnections.CheckInternetConnectionIsAvailable() Then
                    title = "Recheck"
                    bodyText = "Caution! Zenbetra server cannot be reached to check your email, please select one of the below options." & vbCrLf & vbCrLf & vbCrLf &
                        "CHECK: Try to check again" & vbCrLf & vbCrLf &
                        "SEND: Continue sending the email without checking" & vbCrLf & vbCrLf &
                        "RETURN: Go back your email draft"

                Else
                    title = "Recheck_offline"
                    bodyText = "It looks like you are currently offline and therefore Zenbetra is unable to check your email, please select one of the below options." & vbCrLf & vbCrLf & vbCrLf &
                        "CHECK: Try to check again" & vbCrLf & vbCrLf &
                        "SEND: Continue sending the email without checking" & vbCrLf & vbCrLf &
                        "RETURN: Go back your email draft"

                End If

                ' The shared SyncObject keeps dialogs from concurrent checks from overlapping.
                ' Context.Send runs the lambda on the UI thread and waits for it, so the dialog
                ' has closed before UserSelection is read.
                SyncLock WindowsAPIManager.UIContext.SyncObject
                    Try
                        WindowsAPIManager.UIContext.Context.Send(Sub(state)
                                                                     Dim activeWindow As IntPtr = IntPtr.Zero
                                                                     If overallTimeOut Then
                                                                         COMHelper.GetActiveWindowHandle(activeWindow)
                                                                     Else
                                                                         COMHelper.ShowMessage(activeWindow, entryIDString, storeIDString)
                                                                     End If
                                                                     retryBox = New RuleWarningMsgBox(bodyText, String.Empty, title, "Zenbetra Warning", False, False, False)
                                                                     retryBox.ShowDialog(New WindowHandle(activeWindow))
                                                                 End Sub, Nothing)
                    Catch ex As ComponentModel.InvalidAsynchronousStateException
                        My.LogManager.Local.[Error](ex, Reflection.MethodBase.GetCurrentMethod().Name)
                    End Try
                End SyncLock
                createLogEntry(LogEntryType.ERROR, "Retry message shown", retryBox.UserSelection)
                Select Case retryBox.UserSelection
                    Case "Yes"
                        user_response = "yes"
                        Return True

                    Case "Add"
                        user_response = "send"
                        Return False

                    Case "No"
                        user_response = "no"
                        cancel = True
                        Return True

                    Case Else
                        user_response = "na"
                        Return False

                End Select
            Loop

            ShowRetryMessage = False
        Catch ex As Exception
            createLogEntry(LogEntryType.ERROR, "General error", "", ex)
            ShowRetryMessage = False
        End Try

    End Function

    ''' <summary>
    ''' Sends the bus through BackgroundCheck.TimeoutCheck when AIgood or RBgood is set, and leaves
    ''' the raw JSON in API_CheckEmailReturnStr; an empty string means no result. On any exception
    ''' it sets errorTrack and, if re-check is enabled, asks the user through ShowRetryMessage.
    ''' "Check again" repeats the call, and any other answer ends the loop. retry_count only grows,
    ''' so the loop ends only through Exit Do.
    ''' </summary>
    Public Sub CallCheckEmail(ByRef checkEmailInput As checkEmailBus, ByRef API_CheckEmailReturnStr As String, ByRef ZenmeTroAPI As ZenmeTroAPI.af, ByRef errorTrack As Boolean, ByRef cancel As Boolean, email As emailData)

        Dim timerflow As New Stopwatch
        Dim retry_count = 0
        Dim retry As Boolean = False
        Try
            Do While retry_count > -1
                Try
                    If checkEmailInput.AIgood OrElse checkEmailInput.RBgood Then
                        ' Machine name and proxy type are copied onto the bus. Whatever proxy type
                        ' the bus holds after the call becomes the module's proxy_type for later
                        ' checks.
                        checkEmailInput.machine_name = Module1.computer_name
                        checkEmailInput.proxyType = Module1.proxy_type
                        createLogEntry(LogEntryType.WARNING, "calling callCheckEmail", "Proxy_type: " & checkEmailInput.proxyType)
                        API_CheckEmailReturnStr = BackgroundCheck.TimeoutCheck(checkEmailInput, email)
                        Module1.proxy_type = checkEmailInput.proxyType
                        createLogEntry(LogEntryType.WARNING, "after callCheckEmail", "Proxy_type: " & Module1.proxy_type)
                    Else
                        ' With neither flag set nothing is sent. The empty result makes
                        ' CallUserResponse only log timings.
                        createLogEntry(LogEntryType.CRITICAL, "AIgood or RB good false", checkEmailInput.AIgood & " - " & checkEmailInput.RBgood)
                        API_CheckEmailReturnStr = String.Empty
                    End If
                    createLogEntry(LogEntryType.WARNING, "API return", API_CheckEmailReturnStr)
                    ' Success leaves the loop without prompting. errorTrack is not cleared here;
                    ' that happens in CallUserResponse on synccode 0.
                    Exit Do
                Catch wex As WebException
                    If wex.Status = WebExceptionStatus.Timeout Then
                        createLogEntry(LogEntryType.ERROR, "Connection timed out trying to retrieve data from cloud", "", wex)
                    Else
                        createLogEntry(LogEntryType.ERROR, "Error trying to retrieve update from cloud", "", wex)
                    End If
                    API_CheckEmailReturnStr = String.Empty
                    If Settings.IsReCheckEnabled Then retry = True
                    ' errorTrack True keeps AddSignature from stamping the item as checked.
                    errorTrack = True
                Catch ex As Exception
                    API_CheckEmailReturnStr = String.Empty
                    createLogEntry(LogEntryType.ERROR, "Error trying to retrieve update from cloud", "", ex)
                    If Settings.IsReCheckEnabled Then
                        retry = True
                    End If

                    errorTrack = True
                Finally

                End Try

                Try
                    If Settings.IsReCheckEnabled AndAlso retry Then

                        ' Example: the user picks RETURN, so ShowRetryMessage returns True with
                        ' cancel True and the loop exits with cancel set. CHECK returns True with
                        ' cancel False, so retry_count becomes 1 and the call repeats. SEND
                        ' returns False, so the loop exits with an empty result and cancel False.
                        If Not ShowRetryMessage(cancel, retry_count, recheck_limit, checkEmailInput) Or cancel Then

                            Exit Do
                        Else
                            retry_count += 1
                            retry = False
                        End If
                    Else
                        Exit Do
                    End If
                Catch ex As Exception
                    ' If the prompt step throws, the loop goes round again and calls TimeoutCheck
                    ' once more.
                    createLogEntry(LogEntryType.ERROR, "Error doing retry email", "", ex)
                End Try

            Loop
        Catch ex As Exception
            createLogEntry(LogEntryType.ERROR, "general error", "", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Turns the raw result into user interaction. First it stops the overall stopwatch and records
    ''' addin_total. Then it deserialises the result and resolves the item's IDs for dialog
    ''' ownership. On synccode 0 with responses, it shows one warning per response with a message,
    ''' collects each choice, may save compliance alerts, and posts all choices through
    ''' sendUserResponse. cancel ends up True when the user chose No or Ok or abandoned a recipient
    ''' selection. Timings are logged in every branch.
    ''' </summary>
    Public Sub CallUserResponse(ByRef API_CheckEmailReturnStr As String, ByRef API_CheckEmailReturn As API_CheckEmailOutput, ByRef ZenmeTroAPI As ZenmeTroAPI.af, ByRef errorTrack As Boolean, ByRef total_check_watch As Stopwatch, ByRef checkEmailInput As ZenmeTroAPI.af.checkEmailBus, test As Boolean, ByRef Item As RDOMail, ByRef cancel As Boolean, cancellationToken As System.Threading.CancellationToken)

        Dim userResponseInput As New Zenbetra.API.Model.ApiExternal.CheckEmailUserResponse.CheckEmailUserResponseInput
        Dim NetworkTime As Double
        Dim totalCheckTime As Double
        Dim networkTimeINC As Double

        Dim responseTimings As String = String.Empty
        Dim complianceFlow As Boolean = False
        Dim isLiveTrackingEmail As Boolean = checkEmailInput.processedLive

        Try
            'these messages will be messages that contain warning details, which will be displayed to the customer, we will loop through the responses and add it to
            ' a message variable tha tif the cancel function was triggered will stop sending
            createLogEntry(LogEntryType.DEBUG, "checking for user response")
            total_check_watch.Stop()
            ' The stopwatch is the one CheckEmail started at entry, so the total covers the whole
            ' check up to this point.
            totalCheckTime = SetTime(total_check_watch.Elapsed.TotalMilliseconds)

            checkEmailInput.timings.addin_total = CInt(totalCheckTime)
            total_check_watch.Reset()

            responseTimings = JsonConvert.SerializeObject(checkEmailInput.timings)
            ' NetworkTime is the gap between the click and the API call. A click at t and a call
            ' at t+350 ms gives 350, which is logged under "addin".
            checkEmailInput.req_time = Checker.TimeOfAPICall
            NetworkTime = (checkEmailInput.req_time.Subtract(checkEmailInput.click_time)).TotalMilliseconds


            ' An empty string means no result: no product enabled, an error, or the user chose to
            ' send unchecked. Only timings are logged in that case.
            If API_CheckEmailReturnStr <> String.Empty Then


                Dim entryID As IntPtr
                Dim entryIDString As String
                Dim storeIDString As String

                API_CheckEmailReturn = JsonConvert.DeserializeObject(Of API_CheckEmailOutput)(API_CheckEmailReturnStr)
                createLogEntry(LogEntryType.WARNING, "API_CheckEmailReturn.synccode", CStr(API_CheckEmailReturn.synccode))

                entryIDString = String.Empty
                storeIDString = String.Empty

                entryID = IntPtr.Zero

                ' Item is ByRef, so CheckEmail continues with whichever item is assigned here.
                ' Meeting items take their IDs from GetIDsForAppointment's result. Mail checked
                ' off the UI thread is moved to Drafts first, and the moved item's IDs are used.
                If RDOHelper.IsMeetingItem(Item) Then
                    Item = RDOHelper.GetIDsForAppointment(Item, entryIDString, storeIDString)
                    RDOHelper.CopyIDsToAppointment(Item, checkEmailInput)
                Else
                    If Not checkEmailInput.processedLive Then
                        Item = RDOHelper.MoveToDrafts(Item)
                    End If
                    RDOHelper.GetIDsForMail(Item, entryIDString, storeIDString)
                End If

                If API_CheckEmailReturn.synccode = 0 Then

                    ' Only synccode 0 clears errorTrack, and CheckEmail starts it True. Any other
                    ' code, or no result at all, leaves the item unstamped by AddSignature.
                    errorTrack = False
                    ' Time left after subtracting the add-in gap and the server stage timings.
                    ' Total 2000, NetworkTime 300, queuing 100, middleware 200, rulebuilder 400
                    ' and ai 500 gives 500, which is logged as "network".
                    networkTimeINC = totalCheckTime - NetworkTime - API_CheckEmailReturn.timings.queuing - API_CheckEmailReturn.timings.middleware - API_CheckEmailReturn.timings.rulebuilder - API_CheckEmailReturn.timings.ai

                    If API_CheckEmailReturn.responses IsNot Nothing AndAlso API_CheckEmailReturn.responses.Count > 0 Then
                        ' The whole dialog sequence and the post of the choices hold the UI lock,
                        ' so another check's dialogs wait until this check has finished.
                        SyncLock WindowsAPIManager.UIContext.SyncObject
                            userResponseInput.ApiToken = CR_Token
                            userResponseInput.Username = UserName
                            ' UserDomain is the text after the first "@" of UserName. A UserName
                            ' without "@" makes the index throw, and the outer Catch then ends the
                            ' method before any dialog is shown.
                            userResponseInput.UserDomain = Split(UserName, "@")(1)
                            userResponseInput.RbUsername = UserName
                            userResponseInput.YesAndAddResponse = New List(Of String)
                            userResponseInput.Responses = New List(Of Zenbetra.API.Model.ApiExternal.CheckEmailUserResponse.CheckEmailUserResponseProduct)
                            userResponseInput.MachineName = computer_name

                            For Each response In API_CheckEmailReturn.responses

                                Dim DO_YAA As Boolean = False
                                Dim shownMessageBox As RuleWarningMsgBox = Nothing
                                Dim addressresults2 As AddressSelect = Nothing
                                Dim addressresults As AddressSelect = Nothing

                                Dim userResponse As New Zenbetra.API.Model.ApiExternal.CheckEmailUserResponse.CheckEmailUserResponseProduct()
                                ' log_id must have a value here, because .Value is read for every
                                ' response, including ones without a message.
                                userResponse.LogId = response.log_id.Value
                                userResponse.Response = String.Empty
                                userResponse.Product = response.product
                                userResponse.UserShownMessage = False

                                ' A response is shown only when it has a message and cancel is
                                ' still False. Otherwise it is still recorded, with an empty
                                ' Response and UserShownMessage False.
                                If response.message <> String.Empty Then 'show loop here 
                                    If Not cancel Then

                                        ' DO_YAA is True only when yes_and_add has entries, and it
                                        ' is passed to the dialog alongside the action.
                                        If response.yes_and_add IsNot Nothing Then
                                            If response.yes_and_add.Count > 0 Then
                                                DO_YAA = True
                                            End If
                                        End If

                                        ' check_threshold only chooses the log level. The timing
                                        ' text is identical at ERROR and WARNING, and the same
                                        ' pattern repeats in every branch below.
                                        If totalCheckTime > check_threshold Then
                                            createLogEntry(LogEntryType.ERROR, "CheckEmail_time", "", Nothing, """total_response"": " & totalCheckTime & ", ""network"": " & networkTimeINC & ", ""addin"": " & NetworkTime & ", ""queuing"": " & API_CheckEmailReturn.timings.queuing & ", ""middleware"": " & API_CheckEmailReturn.timings.middleware & ", ""rulebuilder"": " & API_CheckEmailReturn.timings.rulebuilder & ", ""ai"": " & API_CheckEmailReturn.timings.ai & ", ""request_id"": " & API_CheckEmailReturn.timings.request_id & ", ""internal_timings"": " & responseTimings)
                                        Else
                                            createLogEntry(LogEntryType.WARNING, "CheckEmail_time", "", Nothing, """total_response"": " & totalCheckTime & ", ""network"": " & networkTimeINC & ", ""addin"": " & NetworkTime & ", ""queuing"": " & API_CheckEmailReturn.timings.queuing & ", ""middleware"": " & API_CheckEmailReturn.timings.middleware & ", ""rulebuilder"": " & API_CheckEmailReturn.timings.rulebuilder & ", ""ai"": " & API_CheckEmailReturn.timings.ai & ", ""request_id"": " & API_CheckEmailReturn.timings.request_id & ", ""internal_timings"": " & responseTimings)
                                        End If

                                        Dim messageText As String = String.Empty

                                        ' Meeting message classes get a lead line plus one " -
                                        ' address" line per ai_recipients entry before the
                                        ' message. A cancellation to a@x and b@x reads: the
                                        ' cancellation lead, " - a@x", " - b@x", a blank line,
                                        ' then the message. Other meeting classes keep the
                                        ' invite/update lead.
                                        If Item.MessageClass.StartsWith("IPM.Schedule.Meeting") Then
                                            Dim meetingRecipientsLead As String = "Note: This warning message affects the calendar invite/update for following recipients:" & vbNewLine
                                            Dim meetingRecipients As String = String.Empty
                                            If Item.MessageClass = "IPM.Schedule.Meeting.Canceled" Then
                                                meetingRecipientsLead = "Note: This warning message affects the calendar cancellation for following recipients:" & vbNewLine
                                            ElseIf Item.MessageClass = "IPM.Schedule.Meeting.Request" Then
                                                meetingRecipientsLead = "Note: This warning message affects the calendar request/update for following recipients:" & vbNewLine
                                            End If
                                            For Each recipient In checkEmailInput.ai_recipients
                                                meetingRecipients = meetingRecipients & vbNewLine & " - " & recipient.address
                                            Next

                                            messageText = meetingRecipientsLead & meetingRecipients & vbNewLine & vbNewLine & response.message
                                        Else
                                            messageText = response.message
                                        End If

                                        ' The warning is shown again for as long as Response stays
                                        ' empty. That happens after an abandoned recipient
                                        ' selection, an empty result from the add dialog, or an
                                        ' unrecognised selection.
                                        Do While userResponse.Response = String.Empty
                                            Try
                                                WindowsAPIManager.UIContext.Context.Send(Sub(state)
                                                                                             Try
                                                                                                 If isLiveTrackingEmail Then
                                                                                                     COMHelper.GetActiveWindowHandle(entryID)
                                                                                                 Else
                                                                                                     COMHelper.ShowMessage(entryID, entryIDString, storeIDString)
                                                                                                 End If
                                                                                                 createLogEntry(LogEntryType.WARNING, "Before a rule warning message box is desplayed.")
                                                                                                 shownMessageBox = New RuleWarningMsgBox(messageText, response.more_details, response.action, "Zenbetra Warning", DO_YAA, response.show_justification, response.show_request_override)
                                                                                                 shownMessageBox.ShowDialog(New WindowHandle(entryID))
                                                                                             Catch ex As Exception
                                                                                                 My.LogManager.Local.[Error](ex, Reflection.MethodBase.GetCurrentMethod().Name)
                                                                                             End Try
                                                                                         End Sub, Nothing)
                                            Catch ex As ComponentModel.InvalidAsynchronousStateException
                                                My.LogManager.Local.[Error](ex, Reflection.MethodBase.GetCurrentMethod().Name)
                                            End Try
                                            ' Marked as shown after the dialog attempt, whether or
                                            ' not Send raised.
                                            userResponse.UserShownMessage = True
                                            createLogEntry(LogEntryType.WARNING, "New rule warning created", shownMessageBox.UserSelection)

                                            Select Case shownMessageBox.UserSelection
                                                Case "Yes"
                                                    ' With tick_recipients, "Yes" opens an AddressSelect
                                                    ' in mode 1 listing them. An empty result sets
                                                    ' cancel and returns to the warning, and a later
                                                    ' non-empty result sets cancel back to False.
                                                    If response.tick_recipients.Count > 0 Then
                                                        Try
                                                            WindowsAPIManager.UIContext.Context.Send(Sub()
                                                                                                         If entryID = IntPtr.Zero Then
                                                                                                             COMHelper.GetActiveWindowHandle(entryID)
                                                                                                         End If
                                                                                                         addressresults = New AddressSelect(response.tick_recipients, CStr(response.log_id.Value), response.product, UserName, 1)
                                                                                                         addressresults.ShowDialog(New WindowHandle(entryID))
                                                                                                     End Sub, Nothing)
                                                        Catch ex As ComponentModel.InvalidAsynchronousStateException
                                                            My.LogManager.Local.[Error](ex, Reflection.MethodBase.GetCurrentMethod().Name)
                                                        End Try
                                                        createLogEntry(LogEntryType.WARNING, "tickRecips.userResponse", addressresults.userResponse)
                                                        If addressresults.userResponse = String.Empty Then

                                                            cancel = True

                                                        Else
                                                            cancel = False
                                                        End If
                                                    End If
                                                    If cancel Then
                                                        userResponse.Response = String.Empty
                                                        ' Jumps past the rest of the Select so justification
                                                        ' and override are still read. The loop then sees
                                                        ' the empty Response and shows the warning again.
                                                        GoTo SentYes
                                                    End If
                                                    userResponse.Response = "yes"
                                                ' "Add" runs the same tick step, then a second
                                                ' AddressSelect in mode 0 over yes_and_add. Its
                                                ' userResponse becomes this response's answer.
                                                Case "Add"

                                                    If response.tick_recipients.Count > 0 Then
                                                        Try
                                                            WindowsAPIManager.UIContext.Context.Send(Sub()
                                                                                                         If entryID = IntPtr.Zero Then
                                                                                                             COMHelper.GetActiveWindowHandle(entryID)
                                                                                                         End If
                                                                                                         addressresults = New AddressSelect(response.tick_recipients, CStr(response.log_id.Value), response.product, UserName, 1)
                                                                                                         addressresults.ShowDialog(New WindowHandle(entryID))
                                                                                                     End Sub, Nothing)
                                                        Catch ex As ComponentModel.InvalidAsynchronousStateException
                                                            My.LogManager.Local.[Error](ex, Reflection.MethodBase.GetCurrentMethod().Name)
                                                        End Try
                                                        createLogEntry(LogEntryType.WARNING, "tickRecips.userResponse", addressresults.userResponse)

                                                        If addressresults.userResponse = String.Empty Then
                                                            cancel = True
                                                        Else
                                                            cancel = False
                                                        End If

                                                    End If

                                                    If cancel Then
                                                        userResponse.Response = String.Empty
                                                        GoTo SentYes
                                                    End If

                                                    Try
                                                        WindowsAPIManager.UIContext.Context.Send(Sub()
                                                                                                     If entryID = IntPtr.Zero Then
                                                                                                         COMHelper.GetActiveWindowHandle(entryID)
                                                                                                     End If
                                                                                                     addressresults2 = New AddressSelect(response.yes_and_add, CStr(response.log_id.Value), response.product, UserName, 0)
                                                                                                     addressresults2.ShowDialog(New WindowHandle(entryID))
                                                                                                 End Sub, Nothing)
                                                    Catch ex As ComponentModel.InvalidAsynchronousStateException
                                                        My.LogManager.Local.[Error](ex, Reflection.MethodBase.GetCurrentMethod().Name)
                                                    End Try
                                                    userResponse.Response = addressresults2.userResponse
                                                    ' Selections from every "Add" are appended to the
                                                    ' one request-wide list, which is deduplicated after
                                                    ' all responses.
                                                    userResponseInput.YesAndAddResponse = New List(Of String)(userResponseInput.YesAndAddResponse.Concat(addressresults2.yes_and_add_response))
                                                Case "No"

                                                    ' "No" and "Ok" both set cancel. Later responses are
                                                    ' not shown, but they are still recorded and still
                                                    ' checked for compliance alerts.
                                                    userResponse.Response = "no"
                                                    cancel = True

                                                Case "Ok"
                                                    userResponse.Response = "ok"
                                                    cancel = True

                                            End Select
SentYes:
                                            ' These values are read on every pass, so the ones
                                            ' kept come from the dialog that ended the loop.
                                            If response.show_justification Then
                                                userResponse.Justification = shownMessageBox.Justification
                                            End If
                                            If response.show_request_override Then
                                                userResponse.RequestOverride = shownMessageBox.RequestOverridden
                                            End If
                                        Loop
                                    End If
                                Else
                                    If totalCheckTime > check_threshold Then
                                        createLogEntry(LogEntryType.ERROR, "CheckEmail_time", "", Nothing, """total_response"": " & totalCheckTime & ", ""network"": " & networkTimeINC & ", ""addin"": " & NetworkTime & ", ""queuing"": " & API_CheckEmailReturn.timings.queuing & ", ""middleware"": " & API_CheckEmailReturn.timings.middleware & ", ""rulebuilder"": " & API_CheckEmailReturn.timings.rulebuilder & ", ""ai"": " & API_CheckEmailReturn.timings.ai & ", ""request_id"": " & API_CheckEmailReturn.timings.request_id & ", ""internal_timings"": " & responseTimings)
                                    Else
                                        createLogEntry(LogEntryType.WARNING, "CheckEmail_time", "", Nothing, """total_response"": " & totalCheckTime & ", ""network"": " & networkTimeINC & ", ""addin"": " & NetworkTime & ", ""queuing"": " & API_CheckEmailReturn.timings.queuing & ", ""middleware"": " & API_CheckEmailReturn.timings.middleware & ", ""rulebuilder"": " & API_CheckEmailReturn.timings.rulebuilder & ", ""ai"": " & API_CheckEmailReturn.timings.ai & ", ""request_id"": " & API_CheckEmailReturn.timings.request_id & ", ""internal_timings"": " & responseTimings)
                                    End If
                                End If

                                ' Only responses with a positive log_id are posted back.
                                If response.log_id > 0 Then
                                    userResponseInput.Responses.Add(userResponse)
                                End If

                                Try
                                    ' Compliance alerts are skipped in test mode. cancel here is
                                    ' the running flag, so a No on an earlier response sends later
                                    ' rules down the cancel branch as well.
                                    If Not test And response.compliance_alert_data IsNot Nothing AndAlso response.compliance_alert_data.Count > 0 Then

                                        For Each complianceRule In response.compliance_alert_data
                                            If complianceRule.forward_to IsNot Nothing Then
                                                If complianceRule.forward_to.Count > 0 Then
                                                    ' Each rule with forward_to addresses starts as
                                                    ' True. When cancelled, it is kept only if
                                                    ' email_on_no is True and only_email_on_request is
                                                    ' False. When sending, it is dropped if
                                                    ' only_email_on_request is set and the user did not
                                                    ' request an override. Example: cancelled with
                                                    ' email_on_no True and only_email_on_request False
                                                    ' saves the alert.
                                                    complianceFlow = True

                                                    If cancel Then
                                                        'If the email is not to be sent, dissolve the compliance alert if its
                                                        If Not complianceRule.email_on_no Then
                                                            complianceFlow = False
                                                        End If
                                                        If complianceRule.only_email_on_request Then
                                                            complianceFlow = False
                                                        End If
                                                    Else
                                                        If complianceRule.only_email_on_request And Not userResponse.RequestOverride Then
                                                            complianceFlow = False
                                                        End If
                                                    End If

                                                    If complianceFlow Then
                                                        Dim meetingItem As RDOMeetingItem = Nothing
                                                        Dim appointmentItem As RDOAppointmentItem = Nothing
                                                        Try
                                                            ' For meeting items the alert is saved on the
                                                            ' associated appointment when one exists, and
                                                            ' otherwise on the meeting item.
                                                            If RDOHelper.IsMeetingItem(Item) Then
                                                                meetingItem = Item
                                                                appointmentItem = meetingItem.GetAssociatedAppointment(False)
                                                                If appointmentItem Is Nothing Then
                                                                    RDOHelper.SaveComplianceAlert(meetingItem, userResponse.Response, response.action, checkEmailInput, complianceRule)
                                                                Else
                                                                    RDOHelper.SaveComplianceAlert(appointmentItem, userResponse.Response, response.action, checkEmailInput, complianceRule)
                                                                    ' Setting the reference to Nothing after release
                                                                    ' stops the Finally from releasing the appointment a
                                                                    ' second time.
                                                                    Marshal.ReleaseComObject(appointmentItem)
                                                                    appointmentItem = Nothing
                                                                End If
                                                            Else
                                                                RDOHelper.SaveComplianceAlert(Item, userResponse.Response, response.action, checkEmailInput, complianceRule)
                                                            End If
                                                        Catch ex As Exception
                                                            My.LogManager.Local.[Error](ex, "Calling the SaveComplianceAlert method.")
                                                        Finally
                                                            If appointmentItem IsNot Nothing Then
                                                                Marshal.ReleaseComObject(appointmentItem)
                                                                appointmentItem = Nothing
                                                            End If
                                                            ' meetingItem is the caller's Item, still in use: only the reference is dropped.
                                                            If meetingItem IsNot Nothing Then
                                                                meetingItem = Nothing
                                                            End If
                                                        End Try
                                                    End If
                                                End If
                                            End If
                                        Next

                                    End If
                                Catch ex As Exception
                                    createLogEntry(LogEntryType.ERROR, "Error sending logs", "", ex)
                                End Try

                            Next

                            ' Removes addresses picked in more than one "Add" dialog before
                            ' posting.
                            userResponseInput.YesAndAddResponse = userResponseInput.YesAndAddResponse.Distinct().ToList


                            'text to be posted to API
                            '' this is the actual API call where the choices made will be added to the database
                            createLogEntry(LogEntryType.DEBUG, "UserResponse upload string", Helper.HideApiToken(JsonConvert.SerializeObject(userResponseInput)))

                            Try
                                ' A failed post is only logged. cancel and the item's fate are not
                                ' affected.
                                Call ZenmeTroAPI.sendUserResponse(userResponseInput, UserName)
                            Catch webEx As WebException
                                createLogEntry(LogEntryType.ERROR, "Web Error trying send user response", "", webEx)
                            Catch ex As Exception
                                createLogEntry(LogEntryType.ERROR, "Web Error trying send user response", "", ex)
                            End Try
                        End SyncLock
                    Else
                        ' Test mode with no responses shows a sample box saying no messages would
                        ' have appeared.
                        If test Then
                            SyncLock WindowsAPIManager.UIContext.SyncObject
                                Try
                                    WindowsAPIManager.UIContext.Context.Send(Sub(state)
                                                                                 If isLiveTrackingEmail Then
                                                                                     COMHelper.GetActiveWindowHandle(entryID)
                                                                                 Else
                                                                                     COMHelper.ShowMessage(entryID, entryIDString, storeIDString)
                                                                                 End If
                                                                                 Dim resultsMessage As RuleWarningMsgBox
                                                                                 resultsMessage = New RuleWarningMsgBox("You would not have seen any messages." & vbNewLine, String.Empty, "Block", "Zenbetra Example Warning", False, False, False)
                                                                                 resultsMessage.ShowDialog(New WindowHandle(entryID))
                                                                             End Sub, Nothing)
                                Catch ex As ComponentModel.InvalidAsynchronousStateException
                                    My.LogManager.Local.[Error](ex, Reflection.MethodBase.GetCurrentMethod().Name)
                                End Try
                            End SyncLock
                        End If
                    End If
                Else
                    ' A non-zero synccode leaves errorTrack as it was. In test mode a sample error
                    ' box is shown.
                    If test Then
                        SyncLock WindowsAPIManager.UIContext.SyncObject
                            Try
                                WindowsAPIManager.UIContext.Context.Send(Sub(state)
                                                                             If isLiveTrackingEmail Then
                                                                                 COMHelper.GetActiveWindowHandle(entryID)
                                                                             Else
                                                                                 COMHelper.ShowMessage(entryID, entryIDString, storeIDString)
                                                                             End If
                                                                             Dim resultsMessage As RuleWarningMsgBox
                                                                             resultsMessage = New RuleWarningMsgBox("Error trying to check email." & vbNewLine, String.Empty, "Block", "Zenbetra Example Warning", False, False, False)
                                                                             resultsMessage.ShowDialog(New WindowHandle(entryID))
                                                                         End Sub, Nothing)
                            Catch ex As ComponentModel.InvalidAsynchronousStateException
                                My.LogManager.Local.[Error](ex, Reflection.MethodBase.GetCurrentMethod().Name)
                            End Try
                        End SyncLock
                    End If
                    If totalCheckTime > check_threshold Then
                        createLogEntry(LogEntryType.ERROR, "CheckEmail_time", "", Nothing, """total_response"": " & totalCheckTime & ", ""network"": " & networkTimeINC & ", ""addin"": " & NetworkTime & ", ""queuing"": " & API_CheckEmailReturn.timings.queuing & ", ""middleware"": " & API_CheckEmailReturn.timings.middleware & ", ""rulebuilder"": " & API_CheckEmailReturn.timings.rulebuilder & ", ""ai"": " & API_CheckEmailReturn.timings.ai & ", ""request_id"": " & API_CheckEmailReturn.timings.request_id & ", ""internal_timings"": " & responseTimings)
                    Else
                        createLogEntry(LogEntryType.WARNING, "CheckEmail_time", "", Nothing, """total_response"": " & totalCheckTime & ", ""network"": " & networkTimeINC & ", ""addin"": " & NetworkTime & ", ""queuing"": " & API_CheckEmailReturn.timings.queuing & ", ""middleware"": " & API_CheckEmailReturn.timings.middleware & ", ""rulebuilder"": " & API_CheckEmailReturn.timings.rulebuilder & ", ""ai"": " & API_CheckEmailReturn.timings.ai & ", ""request_id"": " & API_CheckEmailReturn.timings.request_id & ", ""internal_timings"": " & responseTimings)
                    End If
                End If
            Else
                If totalCheckTime > check_threshold Then
                    createLogEntry(LogEntryType.ERROR, "CheckEmail_time", "", Nothing, """total_response"": " & totalCheckTime & ", ""network"": " & networkTimeINC & ", ""addin"": " & NetworkTime & ", ""queuing"": " & API_CheckEmailReturn.timings.queuing & ", ""middleware"": " & API_CheckEmailReturn.timings.middleware & ", ""rulebuilder"": " & API_CheckEmailReturn.timings.rulebuilder & ", ""ai"": " & API_CheckEmailReturn.timings.ai & ", ""request_id"": " & API_CheckEmailReturn.timings.request_id & ", ""internal_timings"": " & responseTimings)
                Else
                    createLogEntry(LogEntryType.WARNING, "CheckEmail_time", "", Nothing, """total_response"": " & totalCheckTime & ", ""network"": " & networkTimeINC & ", ""addin"": " & NetworkTime & ", ""queuing"": " & API_CheckEmailReturn.timings.queuing & ", ""middleware"": " & API_CheckEmailReturn.timings.middleware & ", ""rulebuilder"": " & API_CheckEmailReturn.timings.rulebuilder & ", ""ai"": " & API_CheckEmailReturn.timings.ai & ", ""request_id"": " & API_CheckEmailReturn.timings.request_id & ", ""internal_timings"": " & responseTimings)
                End If
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.ERROR, "General error trying send user response", "", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Marks a successfully checked item by writing a named string property set to "true". This
    ''' requires that the send was not cancelled, the settings report Exchange and errorTrack is
    ''' False. When do_upload_spreading is set, an MD5 hash of the tenant is also written.
    ''' CheckEmail reads the same property to skip items already checked. cancel and errorTrack are
    ''' ByVal, so nothing flows back to the caller.
    ''' </summary>
    Public Sub AddSignature(ByVal item As RDOMail, ByVal cancel As Boolean, ByVal errorTrack As Boolean, checkEmailBus As checkEmailBus)
        Try
            If Not cancel Then
                If Settings.HasExchange = True Then
                    'only add the headers for exchange users as otherwise users using the Add-in version 2 will try to get the addin version 3 again and again as we have to download the outlook format version 3 for background check
                    If Not errorTrack Then
                        item.Fields("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-ZenmeTroChecked") = "true"
                        If do_upload_spreading Then item.Fields("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-ZenmeTroUpload") = Hash.HashManager.ComputeHash(checkEmailBus.tenant, "MD5", Nothing)
                        ' The item is saved only when the check ran off the UI thread. Live items
                        ' get the properties but are not saved here.
                        If Not checkEmailBus.processedLive Then item.Save()
                    End If
                End If
            End If
        Catch ex As Exception
            createLogEntry(LogEntryType.CRITICAL, "general error", "", ex)
        End Try

    End Sub


    ''' <summary>
    ''' Entry point for one outgoing item. It builds a fresh bus and runs only when some product is
    ''' enabled, UserName is set and the item is not already marked checked. It then fills sender,
    ''' rules, subject and body, recipients, attachments and similar-address data, calls the check
    ''' and the user-response step, and finally queues the upload, stamps the item and updates the
    ''' autocomplete list. cancel is the result for the caller. Errors are logged and never escape.
    ''' </summary>
    Public Sub CheckEmail(ByRef item As RDOMail, ByRef cancel As Boolean, test As Boolean, cancellationToken As System.Threading.CancellationToken)
        'Get passed a mail
        '- get information from the mail
        '- AI get recipients
        '- upload tracking data
        '- manipulate recipient list
        ' **** call function that handles user response and sending.


        'create varaibles 
        Dim timerInt As New Stopwatch
        ' Started at entry and handed to CallUserResponse, which stops it to get the total check
        ' time.
        Dim timerFlow As New Stopwatch

        timerFlow.Start()
        Dim timerStr As String = String.Empty

        Dim ZenmeTroAPI As New ZenmeTroAPI.af
        Dim API_CheckEmailReturn As New API_CheckEmailOutput

        Dim API_CheckEmailReturnStr As String = String.Empty
        ' Starts True so the item is stamped only if CallUserResponse later sees synccode 0.
        Dim errorTrack As Boolean = True
        Dim processItemStack As String = String.Empty
        Dim checkProp As Boolean = False

        Dim email As emailData

        Dim checkEmailInput As New checkEmailBus

        Try

            ' UTC click time, later subtracted from the API call time in CallUserResponse.
            checkEmailInput.click_time = DateTime.UtcNow

            checkEmailInput.ai_recipients = New List(Of newRecipient)
            checkEmailInput.rb_recipients = New Dictionary(Of String, rb_recipient)


            checkEmailInput.emailAttachments = New List(Of attachment)
            checkEmailInput.attachmentTotalSize = 0
            checkEmailInput.AIgood = False
            checkEmailInput.RBgood = False
            checkEmailInput.API_SyncrulesDownloadString = String.Empty
            checkEmailInput.emailBody = String.Empty
            checkEmailInput.emailSubject = String.Empty
            checkEmailInput.replyTo = String.Empty

            checkEmailInput.sender = New ZenmeTroAPI.af.sender_check_email

            checkEmailInput.replyID = storedReplyID
            checkEmailInput.replyTsEmailId = storedUniqueEmailId
            checkEmailInput.replyRecipients = storedReplyRecips

            checkEmailInput.timings = New API_internal_timings


            ' True when running on the UI thread. That drives method 0 (live) versus 1, the Drafts
            ' move, item saving in AddSignature, and how dialog owners are found.
            checkEmailInput.processedLive = WindowsAPIManager.UIContext.MainThreadID = Thread.CurrentThread.ManagedThreadId
            Dim ts_EMAIL_ID As String = RDOHelper.GetUserProperty(item, "TSReplyEmailId")

            ' A TSReplyEmailId user property on the item takes precedence. Only when it is empty
            ' does the module's stored id stay in place.
            If String.IsNullOrEmpty(ts_EMAIL_ID) Then
                checkEmailInput.replyTsEmailId = storedUniqueEmailId
            Else
                checkEmailInput.replyTsEmailId = ts_EMAIL_ID
            End If


            If checkEmailInput.processedLive Then
                checkEmailInput.method = 0
            Else
                checkEmailInput.method = 1
            End If

            '' Check here if temp disable is not on (for AI and RB) 09/11/2015

            If CBool(Settings.HasRuleBuilder OrElse Settings.HasGuardian OrElse Settings.HasEnforcer) Then
                ' This will act as a check that the product is enabled 
                createLogEntry(LogEntryType.WARNING, "start")

                ' Get the username from the user object and add it to the check email bus
                timerInt.Start()
                ' Only this check and its log are timed, so get_username measures the comparison
                ' and not a lookup.
                If UserName = String.Empty Then createLogEntry(LogEntryType.WARNING, "The username couldn't be retrieved.")
                timerInt.Stop()
                checkEmailInput.timings.get_username = SetTime(timerInt.ElapsedMilliseconds)
                timerInt.Reset()

                createLogEntry(LogEntryType.WARNING, "After getUsername")
                If UserName <> String.Empty Then
                    'Get the item, the gives us access to all the properties we need.
                    'Check the item hasn't already been checked. If a user opens an email and deletes it, outlook sends it into the outbox and resends the whole email again. If we don't check if it's already been checked there is the potential of the email being sent twice.

                    timerInt.Start()
                    Try
                        ' The checked marker written by AddSignature. CBool accepts "true"; a
                        ' missing or unconvertible value throws and counts as not checked.
                        checkProp = CBool(item("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-ZenmeTroChecked"))
                        createLogEntry(LogEntryType.WARNING, "ZenmeTroChecked", CStr(checkProp))
                    Catch ex As Exception
                        checkProp = False
                    End Try

                    ' The tracking and email IDs are assigned and saved before the checked test,
                    ' so they are stored even for an item that is then skipped.
                    checkEmailInput.TS_tracking_ID = RDOHelper.CheckTrackingID(item, True)
                    ' The check's upload names the mail by its email ID, which the mail keeps when
                    ' sent and every other upload of it uses.
                    checkEmailInput.TS_email_Id = RDOHelper.GetOrSetTsEmailID(item)
                    item.Save()

                    timerInt.Stop()

                    checkEmailInput.timings.get_tracking_id = SetTime(timerInt.ElapsedMilliseconds)
                    timerInt.Reset()

                    If checkProp = False Then 'if check prop is false then the email has no been checked yet, thererfore we want to run the rest of the script

                        timerInt.Start()
                        createLogEntry(LogEntryType.WARNING, "before getting sender address")
                        GetSenderDetails(item, checkEmailInput)
                        timerInt.Stop()
                        checkEmailInput.timings.get_sender_address = SetTime(timerInt.ElapsedMilliseconds)
                        createLogEntry(LogEntryType.WARNING, "got sender address", checkEmailInput.sender.address)

                        ' The stopwatch was not reset after the sender step, so get_sender_name
                        ' repeats the same elapsed time. Both values come from GetSenderDetails.
                        checkEmailInput.timings.get_sender_name = SetTime(timerInt.ElapsedMilliseconds)
                        timerInt.Reset()

                        If CBool(Settings.HasRuleBuilder) Then
                            timerInt.Start()
                            checkEmailInput.API_SyncrulesDownloadString = Module1.RulesDatabaseSerialised
                            timerInt.Stop()
                            checkEmailInput.timings.get_rules = SetTime(timerInt.ElapsedMilliseconds)
                            timerInt.Reset()


                            ' RBgood tells CallCheckEmail there is rule data to send. Without it
                            ' or AIgood nothing is sent.
                            checkEmailInput.RBgood = True
                        End If

                        Dim expandDL As Boolean = False

                        createLogEntry(LogEntryType.WARNING, "before subject_body")
                        timerInt.Start()
                        Try
                            checkEmailInput.emailSubject = item.Subject
                        Catch ex As Exception
                            createLogEntry(LogEntryType.ERROR, "subject error", "", ex)
                        End Try
                        createLogEntry(LogEntryType.WARNING, "subject", checkEmailInput.emailSubject)
                        Try
                            checkEmailInput.emailBody = item.Body
                        Catch ex As Exception
                            createLogEntry(LogEntryType.ERROR, "body error", "", ex)
                        End Try
                        timerInt.Stop()
                        checkEmailInput.timings.get_sub_body = SetTime(timerInt.ElapsedMilliseconds)
                        timerInt.Reset()

                        timerInt.Start()
                        checkEmailInput.emailType = ZenmeTroAPI.get_email_type(checkEmailInput.emailSubject)

                        Try
                            If CBool(Settings.HasRuleBuilder) Then
                                ' Only the rule data decides whether lists are expanded in
                                ' GetRecipients. A failure here logs and leaves expansion off.
                                expandDL = ZenmeTroAPI.checkExpandDL(checkEmailInput.API_SyncrulesDownloadString, checkEmailInput)
                            End If
                        Catch ex As Exception
                            createLogEntry(LogEntryType.ERROR, "expand_dl error", "", ex)
                        End Try

                        timerInt.Stop()

                        checkEmailInput.timings.expand_dls = SetTime(timerInt.ElapsedMilliseconds)
                        timerInt.Reset()

                        timerInt.Start()
                        createLogEntry(LogEntryType.WARNING, "before getting recipients")
                        GetRecipients(item, checkEmailInput, timerStr, expandDL)
                        createLogEntry(LogEntryType.WARNING, "got recipients")
                        timerInt.Stop()

                        checkEmailInput.timings.get_recipients = SetTime(timerInt.ElapsedMilliseconds)
                        timerInt.Reset()

                        ' Attachments are gathered when rule builder has at least one keyed
                        ' recipient, or when guardian or enforcer is enabled.
                        If (CBool(Settings.HasRuleBuilder) And checkEmailInput.rb_recipients.Count > 0) OrElse CBool(Settings.HasGuardian) OrElse CBool(Settings.HasEnforcer) Then

                            timerInt.Start()
                            GetAttachmentData(item, checkEmailInput)
                            ' The keywords that the scans of the draft's attachments found (AttachmentScanning,
                            ' from the item's AttachmentAdd), for the rules and filters that search attachment content.
                            checkEmailInput.attachmentData = waitForAttachmentScanning(TryCast(olApp.Session.GetItemFromID(item.EntryID), Microsoft.Office.Interop.Outlook.MailItem))
                            createLogEntry(LogEntryType.WARNING, "attachmentTotalSize", CStr(checkEmailInput.attachmentTotalSize))
                            timerInt.Stop()

                            checkEmailInput.timings.get_attachments = SetTime(timerInt.ElapsedMilliseconds)
                            timerInt.Reset()
                        End If

                        createLogEntry(LogEntryType.WARNING, "getProductsOutput.has_guardian", CStr(Settings.HasGuardian))
                        createLogEntry(LogEntryType.WARNING, "getProductsOutput.has_enforcer", CStr(Settings.HasEnforcer))
                        createLogEntry(LogEntryType.WARNING, "getProductsOutput.has_rb", CStr(Settings.HasRuleBuilder))

                        ' Similar-address work needs guardian or enforcer plus at least one
                        ' recipient. Either the whole autocomplete list is sent, or
                        ' Checker.GetSimilar is called on the recipients. AIgood is set in both
                        ' cases.
                        If (CBool(Settings.HasGuardian) Or CBool(Settings.HasEnforcer)) AndAlso checkEmailInput.ai_recipients.Count > 0 Then
                            timerInt.Start()
                            createLogEntry(LogEntryType.WARNING, "new recipients", CStr(checkEmailInput.ai_recipients.Count))
                            createLogEntry(LogEntryType.WARNING, "send_all_autocomp", CStr(Settings.SendAllAutoComplete))

                            If Settings.SendAllAutoComplete Then
                                checkEmailInput.autocomplete = Autocomplete.autoCompleteAddressList
                                createLogEntry(LogEntryType.WARNING, "Total autocomplete list count", CStr(Autocomplete.autoCompleteAddressList.Count))
                            Else
                                Checker.GetSimilar(checkEmailInput.ai_recipients, checkEmailInput.TS_tracking_ID)
                            End If

                            checkEmailInput.AIgood = True
                            timerInt.Stop()
                            checkEmailInput.timings.get_similar = SetTime(timerInt.ElapsedMilliseconds)
                            timerInt.Reset()
                        End If
                        ' order matters, this needs to be after email_type, otherwise cannot check for other fields
                        timerInt.Start()
                        checkEmailInput.replyTo = GetReplyTo(item)
                        timerInt.Stop()
                        checkEmailInput.timings.get_replyTo = SetTime(timerInt.ElapsedMilliseconds)
                        timerInt.Reset()

                        timerInt.Start()
                        ' Identity and filter settings are copied in last, just before the bus is
                        ' turned into the email object.
                        checkEmailInput.username = UserName
                        checkEmailInput.token = CR_Token
                        checkEmailInput.tenant = CR_Domain

                        checkEmailInput.sandpitClient = False
                        checkEmailInput.filters = Settings.RegexHash
                        checkEmailInput.is_exchange = False

                        timerInt.Stop()
                        checkEmailInput.timings.setup_bus = SetTime(timerInt.ElapsedMilliseconds)
                        timerInt.Reset()

                        ' Built from the finished bus. The same email object goes to the check and
                        ' to the upload task.
                        email = Checker.CreateEmail(checkEmailInput)

                        ' CallCheckEmail may set cancel and errorTrack before CallUserResponse
                        ' reads the result. CallUserResponse then sets cancel from the user's
                        ' choices, and may replace item with its moved copy.
                        CallCheckEmail(checkEmailInput, API_CheckEmailReturnStr, ZenmeTroAPI, errorTrack, cancel, email)
                        CallUserResponse(API_CheckEmailReturnStr, API_CheckEmailReturn, ZenmeTroAPI, errorTrack, timerFlow, checkEmailInput, test, item, cancel, cancellationToken)

                        If cancel = False AndAlso Settings.UseNewUploadQueuing AndAlso CanSync Then 'upload if not canceled
                            ' The Sent Items handler skips the mail of this search key: it is uploaded
                            ' here.
                            Checker.LastCheckEmailPRSearchKey = RDOHelper.GetPRSearchKey(item)
                            ' The upload gets its own references: the Finally below clears these.
                            Dim uploadAPI = ZenmeTroAPI, uploadInput = checkEmailInput
                            ' The upload runs on a thread-pool task that is not awaited. Regex
                            ' filter results are computed there only if the email lacks them and
                            ' the bus has filters.
                            Task.Run(Sub()
                                         If email.regex_filters_return Is Nothing And uploadInput.filters IsNot Nothing Then email.regex_filters_return = Checker.CreateRegexFiltersReturn(uploadInput)

                                         ' fake bad emails object
                                         Dim badEmailsObject As badEmails = New badEmails()

                                         Dim emailList As List(Of emailData) = New emailData() {email}.ToList()

                                         ' The last argument is True while the full email sync has
                                         ' not yet completed.
                                         Syncing.uploadEmails(emailList, badEmailsObject, uploadAPI, "email_check", Not EmailSyncDaemon.FullSyncCompleted)

                                     End Sub)
                        Else
                            createLogEntry(LogEntryType.WARNING, String.Format("Email Not uploaded due to {0}: {1}, {2}: {3}", NameOf(Settings.UseNewUploadQueuing), Settings.UseNewUploadQueuing, NameOf(CanSync), CanSync))
                        End If

                        ' Test runs stop here: no stamping, no autocomplete update and no sync
                        ' trigger.
                        If Not test Then
                            timerInt.Start()
                            AddSignature(item, cancel, errorTrack, checkEmailInput)
                            timerInt.Stop()
                            createLogEntry(LogEntryType.DEBUG, "sig_time", timerInt.Elapsed.TotalMilliseconds)
                            ' Stamping slower than one second is logged at CRITICAL level.
                            If timerInt.Elapsed.TotalMilliseconds > 1000 Then createLogEntry(LogEntryType.CRITICAL, "sig_time_too_long", timerInt.Elapsed.TotalMilliseconds)

                            timerInt.Reset()
                            createLogEntry(LogEntryType.DEBUG, "Update autolist")

                            If cancel = False Then
                                timerInt.Start()
                                ' The autocomplete list is updated only for mail that is going
                                ' out.
                                Checker.UpdateList(checkEmailInput.ai_recipients, checkEmailInput.TS_tracking_ID)
                                timerInt.Stop()
                                createLogEntry(LogEntryType.DEBUG, "update_autosuggest_time", timerInt.Elapsed.TotalMilliseconds)
                                If timerInt.Elapsed.TotalMilliseconds > 1000 Then createLogEntry(LogEntryType.CRITICAL, "update_autosuggest_list_too_long", timerInt.Elapsed.TotalMilliseconds)
                                timerInt.Reset()

                                If CanSync Then
                                    If Settings.UseNewUploadQueuing Then
                                        ' With new upload queuing, the sync start message is sent
                                        ' and the method returns, skipping the final log line; the
                                        ' Finally still runs.
                                        AddinModule.CurrentInstance.SendMessage(AddinModuleMessages.EmailSyncStart)
                                        Return
                                    Else
                                        AddinModule.CurrentInstance.SendMessage(AddinModuleMessages.RunSendRecieveEmailSyncTimer)
                                    End If
                                End If
                            End If
                        End If

                    Else
                        ' The item has already been checked mayhaps due ot the user deleting the item and Outlook re-sending it.
                        createLogEntry(LogEntryType.WARNING, "Item already checked")
                    End If
                Else
                    createLogEntry(LogEntryType.CRITICAL, "Username is blank")
                    ' The user name is blank, we can't operate like this.
                End If
            Else
                createLogEntry(LogEntryType.DEBUG, "Temp disable or no products")
            End If

            createLogEntry(LogEntryType.WARNING, "Send finished")
        Catch ex As Exception
            createLogEntry(LogEntryType.ERROR, "general error", "", ex)
        Finally
            ' Only local references are dropped here. item belongs to the caller and is not
            ' released.
            timerInt = Nothing
            errorTrack = False
            ZenmeTroAPI = Nothing
            timerStr = Nothing
            API_CheckEmailReturn = Nothing
            API_CheckEmailReturnStr = Nothing

            checkEmailInput = Nothing
        End Try
    End Sub
End Module
