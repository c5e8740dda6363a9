' Wraps Redemption RDO calls on Outlook items for the rest of the add-in. It reads and writes user
' properties and named MAPI string properties: the JSON "ts-status" record, the TS email ID, the
' tracking ID and the compliance header markers. It also moves items between folders, reports
' entry and store IDs, and writes compliance alerts to disk as a .msg plus .json pair. Every
' member is Shared and keeps no state of its own; the shared state it uses is
' MAPIManager.RdoSession and AddinModule.PrimaryStoreID. Most methods fetch COM sub-objects and
' release them in a Finally block, and most catch and log their own exceptions, returning an empty
' or Nothing default instead of throwing. Several setters change properties without calling Save,
' so the caller decides when the item is written.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

Imports ZenmeTroAPI.af
Imports Redemption
Imports Zenbetra.API.Model.Scribe.V1.Emails.Status
Imports Zenbetra.Common.Extensions
Imports Zenbetra.Common.Windows
Imports ElveNix.IO
Imports Zenbetra.MAPI


Public Class RDOHelper

    Public Shared Function IsMailItemInPrimaryStore(mailItemEntryId As String) As Boolean
        Return IsMailItemInStore(mailItemEntryId, AddinModule.PrimaryStoreID)
    End Function

    ''' <summary>
    ''' Opens the message by entry ID through the shared session and compares its store's entry ID
    ''' with storeEntryId using CompareEntryIDs rather than string equality, because two different
    ''' entry ID strings can refer to the same store. Any failure, including an entry ID that can't
    ''' be opened, is logged and yields False. Both the message and its store are opened inside this
    ''' method, so both are released in Finally.
    ''' </summary>
    Public Shared Function IsMailItemInStore(ByVal mailItemEntryId As String, ByVal storeEntryId As String) As Boolean
        Dim mail As IRDOMail = Nothing
        Dim store As IRDOStore2 = Nothing

        ' Stays False when the message can't be found, so an unknown entry ID reads as "not in
        ' this store".
        Dim result = False
        Try
            mail = MAPIManager.RdoSession.GetMessageFromID(mailItemEntryId)
            If Not mail Is Nothing Then
                store = mail.Store
                result = MAPIManager.RdoSession.CompareEntryIDs(store.EntryID, storeEntryId)
            End If
        Catch ex As Exception
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.Error_Exception, "Error occurred when getting the store for the given entryId",
                           mailItemEntryId, ex, "", "")
        Finally
            If store IsNot Nothing Then store.ReleaseComObject()
            If mail IsNot Nothing Then mail.ReleaseComObject()
        End Try

        Return result
    End Function

    Public Shared Sub RemoveUserProperties(ByVal mail As RDOMail)
        Dim rdoUserProperties As RDOUserProperties = Nothing
        Dim rdoUserProperty As RDOUserProperty = Nothing

        Try
            My.LogManager.Local.Trace("Metric.RDOHelper.RemoveUserProperties.Start")

            rdoUserProperties = mail.UserProperties

            ' Walks the collection from the last index down to 1 because Delete removes the entry
            ' and shifts later indexes; counting upward would skip the property that follows each
            ' deleted one. Only the two names checked below are removed, and the item is not saved
            ' here, so the caller must save for the removal to persist.
            For i As Integer = rdoUserProperties.Count To 1 Step -1
                ' A failure on one property is logged and the loop goes on with the next index;
                ' the Finally releases that pass's property wrapper and clears the variable, so a
                ' stale reference is never released twice.
                Try
                    rdoUserProperty = rdoUserProperties.Item(i)
                    If rdoUserProperty.Name = "MachineGuid" Then
                        rdoUserProperty.Delete()
                    ElseIf rdoUserProperty.Name = "OfflineSentItem" Then
                        rdoUserProperty.Delete()
                    End If
                Catch ex As Exception
                    My.LogManager.Local.[Error](ex, "A User Property can't be removed.")
                Finally
                    If rdoUserProperty IsNot Nothing Then
                        Marshal.ReleaseComObject(rdoUserProperty)
                        rdoUserProperty = Nothing
                    End If
                End Try

            Next

        Catch ex As Exception
            My.LogManager.Local.[Error](ex, "User properties can't be removed.")
        Finally
            If rdoUserProperties IsNot Nothing Then
                Marshal.ReleaseComObject(rdoUserProperties)
                rdoUserProperties = Nothing
            End If
            My.LogManager.Local.Trace("Metric.RDOHelper.RemoveUserProperties.Finish")
        End Try
    End Sub

    Public Shared Sub RemoveUserProperty(ByVal mail As RDOMail, ByVal upName As String)
        Dim rdoUserProperty As RDOUserProperty = Nothing
        Dim rdoUserProperties As RDOUserProperties = Nothing

        Try
            My.LogManager.Local.Trace("Metric.RDOHelper.RemoveUserProperty.Start")

            rdoUserProperties = mail.UserProperties
            rdoUserProperty = rdoUserProperties.Find(upName)
            ' Delete and Save run only when Find returned a property, so calling this for an
            ' absent name leaves the item untouched and unsaved.
            If rdoUserProperty IsNot Nothing Then
                rdoUserProperty.Delete()
                mail.Save()
            End If

        Catch ex As Exception
            My.LogManager.Local.[Error](ex, "Can't remove user property", upName)
        Finally
            If rdoUserProperty IsNot Nothing Then
                Marshal.ReleaseComObject(rdoUserProperty)
                rdoUserProperty = Nothing
            End If
            If rdoUserProperties IsNot Nothing Then
                Marshal.ReleaseComObject(rdoUserProperties)
                rdoUserProperties = Nothing
            End If
            My.LogManager.Local.Trace("Metric.RDOHelper.RemoveUserProperty.Finish")
        End Try
    End Sub

    Public Shared Function GetUserProperty(ByVal rdoMail As RDOMail, ByVal upName As String) As String
        Dim rdoUserProperty As RDOUserProperty = Nothing
        Dim rdoUserProperties As RDOUserProperties = Nothing
        Dim upValue As String = String.Empty
        Try
            My.LogManager.Local.Trace("Metric.RDOHelper.GetUserProperty.Start")

            rdoUserProperties = rdoMail.UserProperties
            rdoUserProperty = rdoUserProperties.Find(upName)
            ' An absent property leaves upValue empty. A property whose Value is Nothing makes
            ' ToString throw; that is logged and also returns the empty string, so callers can't
            ' tell an absent property from an unreadable one.
            If (rdoUserProperty IsNot Nothing) Then
                upValue = rdoUserProperty.Value.ToString()
            End If

        Catch ex As Exception
            My.LogManager.Local.[Error](ex, "A user property value can't be retrieved.")
        Finally
            If rdoUserProperty IsNot Nothing Then
                Marshal.ReleaseComObject(rdoUserProperty)
                rdoUserProperty = Nothing
            End If
            If rdoUserProperties IsNot Nothing Then
                Marshal.ReleaseComObject(rdoUserProperties)
                rdoUserProperties = Nothing
            End If
            My.LogManager.Local.Trace("Metric.RDOHelper.GetUserProperty.Finish")
        End Try

        Return upValue
    End Function

    Public Shared Function getTsEmailStatus(ByVal rdoMail As RDOMail) As EmailStatus
        Dim email_status As String
        Dim tsEmailStatus As EmailStatus = Nothing
        Try
            My.LogManager.Local.Trace("Metric.RDOHelper.getTsEmailStatus.Start")
            email_status = RDOHelper.GetUserProperty(rdoMail, "ts-status")
            ' An empty result from GetUserProperty, whether the property is missing or unreadable,
            ' returns Nothing without parsing. Text that isn't valid EmailStatus JSON throws in
            ' DeserializeObject, is logged at Debug level and also gives Nothing.
            If Not String.IsNullOrEmpty(email_status) Then
                tsEmailStatus = JsonConvert.DeserializeObject(Of EmailStatus)(email_status)
            End If
        Catch ex As Exception
            tsEmailStatus = Nothing
            My.LogManager.Local.Debug(ex, "TS_email_status is null or empty")
        Finally
            My.LogManager.Local.Trace("Metric.RDOHelper.getTsEmailStatus.Finish")
        End Try
        Return tsEmailStatus
    End Function

    Public Shared Function GetTsEmailStatusAsString(ByVal rdoMail As RDOMail) As String
        Dim email_status As String = String.Empty
        Try
            My.LogManager.Local.Trace("Metric.RDOHelper.GetTsEmailStatusAsString.Start")
            ' Returns the raw JSON text of "ts-status", or an empty string when GetUserProperty
            ' finds nothing; unlike getTsEmailStatus it does no parsing, so malformed JSON is
            ' passed through unchanged.
            email_status = RDOHelper.GetUserProperty(rdoMail, "ts-status")
        Catch ex As Exception
            My.LogManager.Local.Debug(ex, "TS_email_status is null or empty")
        Finally
            My.LogManager.Local.Trace("Metric.RDOHelper.GetTsEmailStatusAsString.Finish")
        End Try
        Return email_status
    End Function

    Public Shared Sub AddTsStatusUserProperty(ByVal mail As RDOMail, ByVal status As EmailStatus)
        Dim rdoUserProperty As RDOUserProperty = Nothing
        Dim rdoUserProperties As RDOUserProperties = Nothing
        Dim existingStatus As EmailStatus = Nothing
        Try
            My.LogManager.Local.Trace("Metric.RDOHelper.AddTsStatusUserProperty.Start")

            rdoUserProperties = mail.UserProperties
            rdoUserProperty = rdoUserProperties.Find("ts-status")

            ' A missing property is created as non-printable text and stamped with the current UTC
            ' time for both DateCreated and DateModified. The caller's status object itself is
            ' changed, so its dates differ after the call returns.
            If IsNothing(rdoUserProperty) Then
                rdoUserProperty = rdoUserProperties.Add("ts-status", rdoUserPropertyType.olText, False)
                status.DateCreated = DateTimeOffset.UtcNow
                status.DateModified = DateTimeOffset.UtcNow
                Dim ts As String = JsonConvert.SerializeObject(status)
                rdoUserProperty.Value = ts
                rdoUserProperty.Printable = False
            Else
                ' A "ts-status" of any other type is removed and re-added as text, after which the
                ' deserialization below reads the new property's value rather than the old one.
                If rdoUserProperty.Type <> rdoUserPropertyType.olText Then
                    rdoUserProperties.Remove("ts-status")
                    rdoUserProperty = rdoUserProperties.Add("ts-status", rdoUserPropertyType.olText, False)
                End If
                ' Worked case: if the stored JSON has DateCreated T0 and the caller's status has
                ' none, the written JSON carries T0 plus a DateModified of now; if the stored JSON
                ' is the literal null or has MinValue, DateCreated becomes now as well.
                existingStatus = JsonConvert.DeserializeObject(Of EmailStatus)(Convert.ToString(rdoUserProperty.Value))
                'give existing date created if its not set in status, assume it is an update to existing status.
                If existingStatus Is Nothing OrElse existingStatus.DateCreated = DateTimeOffset.MinValue Then
                    status.DateCreated = DateTimeOffset.UtcNow
                Else
                    'update the new value with the existing date created
                    status.DateCreated = existingStatus.DateCreated
                End If
                status.DateModified = DateTimeOffset.UtcNow
                Dim ts As String = JsonConvert.SerializeObject(status)
                rdoUserProperty.Value = ts
                rdoUserProperty.Printable = False
            End If
            ' If Save throws, the error is logged (a fixed message for one specific HResult,
            ' otherwise the exception text) and SaveAs with an empty path and flag 6 is tried,
            ' which the log text calls a forced save. A failure there is only logged, so the
            ' method can return normally without the change persisted.
            Try
                mail.Save()
            Catch ex As Exception
                If ex.HResult = -2147221238 Then
                    My.LogManager.Local.Debug("A mail item can't be saved using the Save method.")
                Else
                    My.LogManager.Local.Debug(ex.Message)
                End If
                Try
                    mail.SaveAs(String.Empty, 6UL)
                Catch exSaveAs As Exception
                    My.LogManager.Local.Debug("A mail item can't be saved using the SaveAs method with a FORCE_SAVE flag. " + exSaveAs.Message)
                End Try
            End Try

            ' Released and set to Nothing here so the Finally block doesn't release it a second
            ' time; if anything earlier throws, Finally does the release instead.
            Marshal.ReleaseComObject(rdoUserProperty)
            rdoUserProperty = Nothing
        Catch ex As Exception
            ' Unlike most helpers here, errors outside the save step reach the caller, after
            ' Finally has released both COM objects.
            Throw
        Finally
            If rdoUserProperty IsNot Nothing Then
                Marshal.ReleaseComObject(rdoUserProperty)
                rdoUserProperty = Nothing
            End If
            If rdoUserProperties IsNot Nothing Then
                Marshal.ReleaseComObject(rdoUserProperties)
                rdoUserProperties = Nothing
            End If
            My.LogManager.Local.Trace("Metric.RDOHelper.AddTsStatusUserProperty.Finish")
        End Try
    End Sub

    ''' <summary>
    ''' Performs the same steps as AddTsStatusUserProperty: create or retype "ts-status" as text,
    ''' keep an earlier DateCreated when the stored JSON has one, stamp DateModified with the
    ''' current UTC time, save with the SaveAs fallback and rethrow other errors. The status
    ''' argument is changed in place here too.
    ''' </summary>
    Public Shared Sub UpdateTsStatusUserProperty(ByVal mail As RDOMail, ByVal status As EmailStatus)
        Dim rdoUserProperty As RDOUserProperty = Nothing
        Dim rdoUserProperties As RDOUserProperties = Nothing
        Dim existingStatus As EmailStatus = Nothing
        Dim strStatus As String = String.Empty
        Try
            My.LogManager.Local.Trace("Metric.RDOHelper.AddTsStatusUserProperty.Start")

            rdoUserProperties = mail.UserProperties
            rdoUserProperty = rdoUserProperties.Find("ts-status")

            If IsNothing(rdoUserProperty) Then
                rdoUserProperty = rdoUserProperties.Add("ts-status", rdoUserPropertyType.olText, False)
                status.DateCreated = DateTimeOffset.UtcNow
                status.DateModified = DateTimeOffset.UtcNow
                strStatus = JsonConvert.SerializeObject(status)
                rdoUserProperty.Value = strStatus
                rdoUserProperty.Printable = False
            Else
                If rdoUserProperty.Type <> rdoUserPropertyType.olText Then
                    rdoUserProperties.Remove("ts-status")
                    rdoUserProperty = rdoUserProperties.Add("ts-status", rdoUserPropertyType.olText, False)
                End If
                existingStatus = JsonConvert.DeserializeObject(Of EmailStatus)(Convert.ToString(rdoUserProperty.Value))
                'give existing date created if its not set in status, assume it is an update to existing status.
                If existingStatus Is Nothing OrElse existingStatus.DateCreated = DateTimeOffset.MinValue Then
                    status.DateCreated = DateTimeOffset.UtcNow
                Else
                    'update the new value with the existing date created
                    status.DateCreated = existingStatus.DateCreated
                End If
                status.DateModified = DateTimeOffset.UtcNow
                strStatus = JsonConvert.SerializeObject(status)
                rdoUserProperty.Value = strStatus
                rdoUserProperty.Printable = False
            End If
            Try
                mail.Save()
            Catch ex As Exception
                If ex.HResult = -2147221238 Then
                    My.LogManager.Local.Debug("A mail item can't be saved using the Save method.")
                Else
                    My.LogManager.Local.Debug(ex.Message)
                End If
                Try
                    mail.SaveAs(String.Empty, 6UL)
                Catch exSaveAs As Exception
                    My.LogManager.Local.Debug("A mail item can't be saved using the SaveAs method with a FORCE_SAVE flag. " + exSaveAs.Message)
                End Try
            End Try

            Marshal.ReleaseComObject(rdoUserProperty)
            rdoUserProperty = Nothing
        Catch ex As Exception
            Throw
        Finally
            If rdoUserProperty IsNot Nothing Then
                Marshal.ReleaseComObject(rdoUserProperty)
                rdoUserProperty = Nothing
            End If
            If rdoUserProperties IsNot Nothing Then
                Marshal.ReleaseComObject(rdoUserProperties)
                rdoUserProperties = Nothing
            End If
            My.LogManager.Local.Trace("Metric.RDOHelper.AddTsStatusUserProperty.Finish")
        End Try
    End Sub

    Public Shared Sub DeleteTsStatusUserProperty(ByVal mail As RDOMail)
        ' Goes through RemoveUserProperty, so the item is saved only when a "ts-status" property
        ' existed.
        RemoveUserProperty(mail, "ts-status")
    End Sub


    ''' <summary>
    ''' Moves the item into the parent of its current folder, one level up in the folder tree, and
    ''' returns the message given back by Move, or Nothing if any step fails. The passed-in item is
    ''' released in Finally on every path, so the caller must stop using its own reference and work
    ''' with the returned object.
    ''' </summary>
    Public Shared Function MoveToDrafts(ByVal item As RDOMail) As RDOMail
        Dim result As RDOMail = Nothing
        Dim rdoFolder As RDOFolder = Nothing
        Dim rdoParent As RDOFolder = Nothing

        Try
            My.LogManager.Local.Trace("Metric.RDOHelper.MoveToDrafts.Start")

            rdoFolder = item.Parent
            rdoParent = rdoFolder.Parent
            result = item.Move(rdoParent)
        Catch ex As Exception
            My.LogManager.Local.[Error](ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        Finally
            If rdoFolder IsNot Nothing Then
                Marshal.ReleaseComObject(rdoFolder)
                rdoFolder = Nothing
            End If
            If rdoParent IsNot Nothing Then
                Marshal.ReleaseComObject(rdoParent)
                rdoParent = Nothing
            End If
            If item IsNot Nothing Then
                Marshal.ReleaseComObject(item)
                item = Nothing
            End If
            My.LogManager.Local.Trace("Metric.RDOHelper.MoveToDrafts.Finish")
        End Try

        Return result
    End Function

    Public Shared Sub GetIDsForMail(ByVal item As RDOMail,
                                    <Out()> ByRef entryID As String,
                                    <Out()> ByRef storeID As String)
        Dim rdoStore As RDOStore = Nothing
        Try
            My.LogManager.Local.Trace("Metric.RDOHelper.GetIDsForMail.Start")

            ' Saves first so the item, including a newly created one, has a persisted entry ID to
            ' report. storeID starts empty and is filled only when the item has a store; on an
            ' exception the error is logged and the out values keep whatever they held when it
            ' happened.
            item.Save()
            entryID = item.EntryID
            storeID = String.Empty
            rdoStore = item.Store
            If rdoStore IsNot Nothing Then
                storeID = rdoStore.EntryID
            End If
        Catch ex As Exception
            My.LogManager.Local.[Error](ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        Finally
            If rdoStore IsNot Nothing Then
                Marshal.ReleaseComObject(rdoStore)
                rdoStore = Nothing
            End If
            My.LogManager.Local.Trace("Metric.RDOHelper.GetIDsForMail.Finish")
        End Try
    End Sub

    Public Shared Function GetIDsForAppointment(ByVal item As RDOMail,
                                                <Out()> ByRef entryID As String,
                                                <Out()> ByRef storeID As String) As RDOMail

        Dim rdoMeetingItem As RDOMeetingItem = Nothing
        Dim rdoAppointmentItem As RDOMail = Nothing
        Dim rdoStore As RDOStore = Nothing

        Try
            My.LogManager.Local.Trace("Metric.RDOHelper.GetIDsForAppointment.Start")

            rdoMeetingItem = item
            ' GetAssociatedAppointment receives False when called on the UI main thread and True
            ' on any other thread; the check compares managed thread IDs with the one recorded in
            ' WindowsAPIManager.UIContext.
            If WindowsAPIManager.UIContext.MainThreadID = System.Threading.Thread.CurrentThread.ManagedThreadId Then
                rdoAppointmentItem = rdoMeetingItem.GetAssociatedAppointment(False)
            Else
                rdoAppointmentItem = rdoMeetingItem.GetAssociatedAppointment(True)
            End If
            If rdoAppointmentItem IsNot Nothing Then
                entryID = rdoAppointmentItem.EntryID
                storeID = String.Empty
                rdoStore = rdoAppointmentItem.Store
                ' When an appointment is found, its IDs are reported and the meeting item itself
                ' is deleted; otherwise the meeting item's own IDs are reported and nothing is
                ' deleted.
                rdoMeetingItem.Delete()
            Else
                entryID = rdoMeetingItem.EntryID
                storeID = String.Empty
                rdoStore = rdoMeetingItem.Store
            End If
            If rdoStore IsNot Nothing Then
                storeID = rdoStore.EntryID
            End If
        Catch ex As Exception
            My.LogManager.Local.[Error](ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        Finally
            If rdoStore IsNot Nothing Then
                Marshal.ReleaseComObject(rdoStore)
                rdoStore = Nothing
            End If
            ' The meeting item is released only when an appointment was found. rdoMeetingItem
            ' refers to the same object as item, so in that case the caller's item is released too
            ' and the returned appointment is the one to use; without an appointment the original
            ' item comes back unreleased.
            If rdoAppointmentItem IsNot Nothing AndAlso rdoMeetingItem IsNot Nothing Then
                Marshal.ReleaseComObject(rdoMeetingItem)
                rdoMeetingItem = Nothing
            End If
            My.LogManager.Local.Trace("Metric.RDOHelper.GetIDsForAppointment.Finish")
        End Try

        If rdoAppointmentItem IsNot Nothing Then
            Return rdoAppointmentItem
        Else
            Return item
        End If

    End Function

    Public Shared Function IsMeetingItem(ByVal item As RDOMail) As Boolean
        If item Is Nothing Then Return False
        ' Matches by prefix so any class beginning with "IPM.Schedule.Meeting", such as
        ' "IPM.Schedule.Meeting.Request", counts; the comparison is case-sensitive.
        If Not String.IsNullOrWhiteSpace(item.MessageClass) And
           item.MessageClass.StartsWith("IPM.Schedule.Meeting") Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function IsAppoinmentItem(ByVal item As RDOMail) As Boolean
        If item Is Nothing Then Return False
        ' Prefix match as well, so "IPM.Appointment" and any class beginning with it return True;
        ' a meeting request, whose class starts with "IPM.Schedule", returns False.
        If Not String.IsNullOrWhiteSpace(item.MessageClass) And
           item.MessageClass.StartsWith("IPM.Appointment") Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Sub CopyIDsToAppointment(ByVal item As RDOMail,
                                           ByRef checkEmailInput As checkEmailBus)
        Try
            My.LogManager.Local.Trace("Metric.RDOHelper.CopyIDsToAppointment.Start")

            ' Each named property is written in its own Try so a failure on the TS email ID still
            ' lets the tracking ID be written. Nothing is saved here; the caller has to save the
            ' item for the values to persist. The ByRef input is only read.
            Try
                createLogEntry(Zenbetra.Common.Logging.LogEntryType.Information, "Adding TS_ID to the appointment item.", checkEmailInput.TS_email_Id, Nothing, "", "")
                item("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-TS-Email-Id") =
                    checkEmailInput.TS_email_Id
            Catch ex As Exception
                createLogEntry(Zenbetra.Common.Logging.LogEntryType.General_Error, "General Error", "", ex, "", "")
            End Try

            Try
                createLogEntry(Zenbetra.Common.Logging.LogEntryType.Information, "Adding TS_tracking_ID to the appointment item.", checkEmailInput.TS_tracking_ID, Nothing, "", "")
                item("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-TS-tracking-ID") =
                    checkEmailInput.TS_tracking_ID
            Catch ex As Exception
                createLogEntry(Zenbetra.Common.Logging.LogEntryType.General_Error, "General Error", "", ex, "", "")
            End Try
        Catch ex As Exception
            My.LogManager.Local.[Error](ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        Finally
            My.LogManager.Local.Trace("Metric.RDOHelper.CopyIDsToAppointment.Finish")
        End Try
    End Sub

    Public Shared Function MoveToOutbox(ByVal rdoMail As RDOMail) As RDOMail
        Dim result As RDOMail = Nothing
        Dim rdoFolder As RDOFolder = Nothing

        Try
            My.LogManager.Local.Trace("Metric.RDOHelper.MoveToOutbox.Start")

            ' Uses the session's default Outbox rather than an Outbox in the item's own store.
            ' Returns the message given by Move, or Nothing on failure; the passed-in rdoMail is
            ' not released here, unlike in MoveToDrafts.
            rdoFolder = MAPIManager.RdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderOutbox)
            result = rdoMail.Move(rdoFolder)
        Catch ex As Exception
            My.LogManager.Local.[Error](ex, System.Reflection.MethodInfo.GetCurrentMethod().Name)
        Finally
            If rdoFolder IsNot Nothing Then
                Marshal.ReleaseComObject(rdoFolder)
                rdoFolder = Nothing
            End If
            My.LogManager.Local.Trace("Metric.RDOHelper.MoveToOutbox.Finish")
        End Try

        Return result
    End Function

    Public Shared Function GetOrSetTsEmailID(ByVal rdoMail As RDOMail) As String
        Dim TS_email_ID As String = String.Empty

        Try
            My.LogManager.Local.Trace("Metric.RDOHelper.GetOrSetTsEmailID.Start")

            TS_email_ID = RDOHelper.GetTsEmailID(rdoMail)
            ' A blank result from GetTsEmailID, meaning neither the named property nor the headers
            ' held an ID, gets a new GUID in its standard hyphenated text form, written to the
            ' X-TS-Email-Id named property and saved at once. If the write or Save fails, the
            ' error is logged and the new GUID is still returned, even though the item may not
            ' hold it.
            If String.IsNullOrWhiteSpace(TS_email_ID) Then
                createLogEntry(Zenbetra.Common.Logging.LogEntryType.Debug, "No TS_ID exists yet for the Outlook item.", "", Nothing, "", "")
                TS_email_ID = Guid.NewGuid().ToString()
                rdoMail("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-TS-Email-Id") = TS_email_ID
                rdoMail.Save()
            End If
        Catch ex As Exception
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.Verbose, "General Error", "", ex, "", "")
        Finally
            My.LogManager.Local.Trace("Metric.RDOHelper.GetOrSetTsEmailID.Finish")
        End Try
        Return TS_email_ID
    End Function

    Public Shared Function GetTsEmailID(ByVal rdoMail As RDOMail) As String

        Dim TS_email_ID As String = String.Empty
        Dim mailheaders As String = String.Empty

        Try
            My.LogManager.Local.Trace("Metric.RDOHelper.GetTsEmailID.Start")
            ' The named property is checked first; only when it is blank does the lookup fall back
            ' to the raw transport header text read by proptag.
            TS_email_ID = rdoMail("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-TS-Email-Id")

            If Not String.IsNullOrWhiteSpace(TS_email_ID) Then
                createLogEntry(Zenbetra.Common.Logging.LogEntryType.Debug, "TS_email_ID exists", TS_email_ID, Nothing, "", "")
            Else
                'Try to get it from the headers
                mailheaders = rdoMail("http://schemas.microsoft.com/mapi/proptag/0x007D001E")
                If Not String.IsNullOrWhiteSpace(mailheaders) Then
                    ' The lookbehind needs "x-ts-email-id:" plus one whitespace character, matched
                    ' case-insensitively; the match then takes non-space characters up to a word
                    ' boundary. For a header line "X-TS-Email-Id: abc-123" followed by a line
                    ' break the result is "abc-123". No match gives an empty string, and a match
                    ' taking over 300 ms throws a timeout that the outer Catch logs.
                    TS_email_ID = Regex.Match(mailheaders, "(?<=x-ts-email-id:\s)\S*\b", RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(300)).Value
                    createLogEntry(Zenbetra.Common.Logging.LogEntryType.Debug, "Retrieved X-TS-Email-ID from Header", TS_email_ID, Nothing, "", "")
                Else
                    createLogEntry(Zenbetra.Common.Logging.LogEntryType.Debug, "Header returned was null or empty", "", Nothing, "", "")
                End If
            End If

        Catch ex As Exception
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.General_Error, "General Error", "", ex, "", "")
        Finally
            My.LogManager.Local.Trace("Metric.RDOHelper.GetTsEmailID.Finish")
        End Try

        Return TS_email_ID
    End Function

    Public Shared Function CheckTrackingID(ByVal rdoMail As RDOMail, Optional ByVal increment As Boolean = True) As String
        Dim trackingID As String = String.Empty

        Try
            My.LogManager.Local.Trace("Metric.RDOHelper.CheckTrackingID.Start")
            ' Reading is in its own Try so a missing or unreadable property leaves trackingID
            ' empty and processing still goes on to Helper.GetNewTrackingID, which receives the
            ' existing value (or empty) and the increment flag.
            Try
                trackingID = rdoMail("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-TS-tracking-ID")
                createLogEntry(Zenbetra.Common.Logging.LogEntryType.Information, "TS_tracking_ID exists", trackingID, Nothing, "", "")
            Catch ex As Exception
                createLogEntry(Zenbetra.Common.Logging.LogEntryType.Verbose, "Error checking whether the Tracking ID property exists", "", ex, "", "")
            End Try

            trackingID = Helper.GetNewTrackingID(trackingID, increment)

            ' The new value is written back to the named property but the item is not saved here.
            ' If GetNewTrackingID throws, the value read from the item is logged and returned; if
            ' this write throws, the new value is returned although the item doesn't hold it.
            rdoMail("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-TS-tracking-ID") = trackingID
        Catch ex As Exception
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.General_Error, "General Error", "", ex, "", "")
        Finally
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.Information, "TS_tracking_ID", trackingID, Nothing, "", "")
            My.LogManager.Local.Trace("Metric.RDOHelper.CheckTrackingID.Finish")
        End Try

        Return trackingID
    End Function

    Public Shared Sub AddUserProperty(ByVal rdoMail As RDOMail, ByVal upName As String, ByVal value As Object)
        Dim trackingID As String = String.Empty

        Try
            ' Writes through the item's indexer, so upName is used as the property name exactly as
            ' given; the item is not saved, and a failure is logged at Information level only.
            rdoMail.item(upName) = value
        Catch ex As Exception
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.Information, "General Error", "", ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Marks each message with the sync count, so the MAPI table scans skip it from now on. A
    ''' message that can't be opened (moved to another store) is logged and left.
    ''' </summary>
    Public Shared Sub MarkItems(ByVal entryIDs As List(Of String), ByVal syncCount As Integer)
        For Each entryId In entryIDs
            Dim rdoMail As RDOMail = Nothing
            Try
                ' Each entry is opened against the primary store, whatever store it came from, and
                ' released at the end of its own pass, so this loop keeps one message open at a
                ' time.
                rdoMail = MAPIManager.RdoSession.GetMessageFromID(entryId, AddinModule.PrimaryStoreID)
                MAPIManager.AddUserProperty(rdoMail, syncCount)
            Catch ex As Exception
                createLogEntry(Zenbetra.Common.Logging.LogEntryType.Warn, "An item can't be marked as synced", entryId, ex, "", "")
            Finally
                If rdoMail IsNot Nothing Then rdoMail.ReleaseComObject()
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Writes &lt;LocalAppData&gt;\ZenmeTro\&lt;user&gt;\Zenbetra Compliance
    ''' Alerts\&lt;trackingID&gt;.msg. filePath is returned without an extension so that callers can
    ''' add their own.
    ''' </summary>
    Public Shared Function SaveComplianceItemToDisk(ByVal rdoMail As RDOMail,
                                                    ByVal userName As String,
                                                    ByRef filePath As String) As String
        ' CheckTrackingID runs with increment False; its result, which it also writes back to the
        ' item without saving, becomes both the file name and the return value.
        Dim trackingID = CheckTrackingID(rdoMail, False)
        Dim saveFolder As String = String.Empty
        Try
            saveFolder = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                                "ZenmeTro",
                                                Module1.FixIllegalFolderName(userName),
                                                "Zenbetra Compliance Alerts")
            ' filePath is assigned before the folder is created and the save runs, so a later
            ' failure still leaves the caller with the intended path; a failure before this
            ' assignment leaves filePath as the caller passed it.
            filePath = System.IO.Path.Combine(saveFolder, trackingID)
            If (Not System.IO.Directory.Exists(saveFolder)) Then
                System.IO.Directory.CreateDirectory(saveFolder)
            End If
            rdoMail.SaveAs(filePath + ".msg", rdoSaveAsType.olMSGUnicode)
        Catch ex As Exception
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.General_Error, "An error while saving an item to the disk.", "", ex, "", "")
        End Try
        Return trackingID
    End Function

    Public Shared Sub SaveComplianceAlert(ByVal item As RDOMail,
                                          ByVal userResponse As String,
                                          ByVal action As String,
                                          ByVal checkEmailInput As checkEmailBus,
                                          ByVal complianceAlert As ComplianceAlert)
        Dim filePath = String.Empty
        Dim complianceEntry = String.Empty
        Try
            ' The SourceMsgID initializer runs SaveComplianceItemToDisk, which fills filePath
            ' through ByRef before serialization finishes, so the WriteAllText below writes the
            ' .json beside the .msg under the same base name. If saving the .msg failed, the JSON
            ' is still written, with SourceMsgID set to the tracking ID.
            complianceEntry = JsonConvert.SerializeObject(New ComplianceEntry() With
                {
                  .Action = action,
                  .Response = userResponse,
                  .Alert = complianceAlert,
                  .SourceMsgID = RDOHelper.SaveComplianceItemToDisk(item, checkEmailInput.username, filePath)
                })
            System.IO.File.WriteAllText(filePath + ".json", complianceEntry)
        Catch ex As Exception
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.General_Error, "An error while saving an item to the disk.", "", ex, "", "")
        End Try
    End Sub

    Public Shared Function GetMessageId(ByVal item As RDOMail, TS_tracking_ID As String) As String
        Dim messageClass As String = String.Empty
        Try
            ' Reads one MAPI string property by proptag; a failed read is logged at Debug level
            ' with TS_tracking_ID passed along and yields an empty string.
            messageClass = item("http://schemas.microsoft.com/mapi/proptag/0x1035001F")
        Catch ex As Exception
            messageClass = String.Empty
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.Debug, "general error", "", ex, "", TS_tracking_ID)
        End Try
        Return messageClass
    End Function

    ''' <summary>
    ''' Declares no return type, so the Boolean comes back as Object. Any error, including an item
    ''' with no store, is logged and gives False.
    ''' </summary>
    Public Shared Function IsInDefaultStore(ByVal item As RDOMail)
        Dim result As Boolean = False

        Dim store As RDOStore = Nothing
        Try
            store = item.Store
            result = store.Default
        Catch ex As Exception
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.General_Error, "general error", "", ex, "", "")
        Finally
            If store IsNot Nothing Then
                Marshal.ReleaseComObject(store)
                store = Nothing
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' X-ZenmeTroChecked is always set. The other two properties are skipped for MaliciousMailbox
    ''' alerts. Everything is saved in one Save call.
    ''' </summary>
    Public Shared Sub AddEmailHeaders(ByVal item As RDOMail, alertType As AlertType)
        Try
            item("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-ZenmeTroChecked") = "true"

            ' Set custom headers only for non-MaliciousMailbox alerts.
            If alertType <> AlertType.MaliciousMailbox Then
                item("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/Auto-Submitted") = "auto-generated"
                item("http://schemas.microsoft.com/mapi/proptag/0x3FDF0003") = -1
            End If
            ' A failed write or Save is logged and not retried, so the item can be left with some
            ' of these values changed in memory but not saved.
            item.Save()
        Catch ex As Exception
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.General_Error, "Error occurred on adding email headers", "", ex, "", "")
        End Try
    End Sub

    Public Shared Function GetSearchKeyTrackingID(ByVal item As RDOMail) As String
        Dim tracing_id As String = Nothing
        Try
            ' Returns Nothing, not an empty string, when the read fails;
            ' GetIncrementalSearchKeyTrackingID tests for that Nothing before using the value.
            tracing_id = item("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-TS-tracking-ID")
        Catch ex As Exception
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.General_Error, "Error occurred on reading the search key tracking ID", "", ex, "", "")
        End Try
        Return tracing_id
    End Function

    Public Shared Function GetPRSearchKey(ByVal item As RDOMail) As String
        Dim resultID As String = String.Empty
        Try
            ' ConvertMAPIBinaryToHexString turns the search key's bytes into uppercase hex; any
            ' error in the read or the conversion is logged and gives an empty string.
            resultID = ConvertMAPIBinaryToHexString(item.Item(Consts.PR_SEARCH_KEY))
        Catch ex As Exception
            resultID = String.Empty
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.Debug, "Error getting PR_SEARCH_KEY", "", ex, "", "")
        End Try
        Return resultID
    End Function

    Public Shared Function GetIncrementalSearchKeyTrackingID(ByVal item As RDOMail) As String
        Dim resultID As String = String.Empty
        Try
            Dim trackingID As String = GetSearchKeyTrackingID(item)
            resultID = ConvertMAPIBinaryToHexString(item.Item(Consts.PR_SEARCH_KEY))

            ' If the stored tracking ID already contains the hex search key, the next ID is
            ' derived from that tracking ID; otherwise it is derived from the hex key alone, both
            ' with increment True. An empty hex key counts as contained in any non-null tracking
            ' ID, so that case takes the first branch. On an exception the method returns an empty
            ' string.
            If trackingID IsNot Nothing AndAlso trackingID.Contains(resultID) Then
                createLogEntry(Zenbetra.Common.Logging.LogEntryType.Information, "The PR_SEARCH_KEY and tracking ID are equals.", "", Nothing, "", "")
                Return Helper.GetNewTrackingSearchKeyID(trackingID, True)
            Else
                createLogEntry(Zenbetra.Common.Logging.LogEntryType.Information, "Creating a new tracking ID based on the PR_SEARCH_KEY value.", "", Nothing, "", "")
                Return Helper.GetNewTrackingSearchKeyID(resultID, True)
            End If

        Catch ex As Exception
            resultID = String.Empty
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.Debug, "Error getting PR_SEARCH_KEY", "", ex, "", "")
        End Try
        Return resultID
    End Function

    Public Shared Sub AddTsTrackingId(ByVal item As RDOMail, ByVal value As String)
        Try
            item("http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-TS-tracking-ID") = value
        Catch ex As Exception
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.Debug, "Error while adding the TS_tracking_ID value to the email header", "", ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Converts a MAPI binary value to uppercase hex, two characters per byte, using LBound and
    ''' UBound so the array's base doesn't matter. Each element is widened to Long and formatted in
    ''' base 16, and single-digit results get a leading zero: bytes 10 and 255 give "0a" and "ff",
    ''' so the result is "0AFF". An empty array yields an empty string.
    ''' </summary>
    Private Shared Function ConvertMAPIBinaryToHexString(ByVal bytes As Object) As String

        Dim sb As New StringBuilder
        Dim iPos As Integer
        Dim strTemp As String

        For iPos = LBound(bytes) To UBound(bytes)
            strTemp = Convert.ToString(CType(bytes(iPos), Long), 16)
            If strTemp.Length = 1 Then strTemp = "0" & strTemp
            sb.Append(strTemp)
        Next

        ConvertMAPIBinaryToHexString = sb.ToString.ToUpper

    End Function

    Public Shared Sub AttachLogFile(ByVal attachments As RDOAttachments, ByVal filePath As String)
        Dim attachment As RDOAttachment = Nothing
        Try
            ' A missing file is skipped without logging. The attachment returned by Add is
            ' released right away, and the message owning the collection is not saved here.
            If (System.IO.File.Exists(filePath)) Then
                attachment = attachments.Add(filePath)
            End If
        Catch ex As Exception
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.General_Error, "Error occurred on adding attachment", "", ex, "", "")
        Finally
            If attachment IsNot Nothing Then
                Marshal.ReleaseComObject(attachment)
                attachment = Nothing
            End If
        End Try
    End Sub

    Public Shared Sub TryToRetrieveSmtpAddressUsingGAL(ByRef emailAddress As String, ByRef name As String, ByVal rdoSession As IRDOSession)
        ' The GAL lookup runs only when isEmailAddress rejects emailAddress. When ResolveName
        ' finds an entry, both ByRef arguments are overwritten with its SMTP address and display
        ' name; when nothing resolves, both keep their input values, and an error is logged.
        If isEmailAddress(emailAddress) = False Then
            Dim rdoAddressBook As RDOAddressBook = Nothing
            Dim rdoAddressList As RDOAddressList = Nothing
            Dim rdoAddressEntrie As RDOAddressEntry = Nothing
            Try
                rdoAddressBook = rdoSession.AddressBook
                rdoAddressList = rdoAddressBook.GAL
                rdoAddressEntrie = rdoAddressList.ResolveName(emailAddress)
                If (Not rdoAddressEntrie Is Nothing) Then
                    emailAddress = rdoAddressEntrie.SMTPAddress
                    name = rdoAddressEntrie.Name
                End If
            Catch ex As Exception
                createLogEntry(Zenbetra.Common.Logging.LogEntryType.General_Error, "Retrieving an SMTP address using GAL", "", ex, "", "")
            Finally
                ' The entry, list and address book are released in reverse order of how they were
                ' obtained.
                If rdoAddressEntrie IsNot Nothing Then
                    rdoAddressEntrie.ReleaseComObject()
                End If

                If rdoAddressList IsNot Nothing Then
                    rdoAddressList.ReleaseComObject()
                End If

                If rdoAddressBook IsNot Nothing Then
                    rdoAddressBook.ReleaseComObject()
                End If
            End Try
        Else
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.Debug, "The email address is absent or not valid", emailAddress, Nothing, "", "")
        End If
    End Sub

    Public Shared Function GetEmailHeaders(ByVal item As RDOMail) As String
        Dim headers As String = String.Empty
        Try
            headers = item("http://schemas.microsoft.com/mapi/proptag/0x007D001E")

            ' A read that yields Nothing is returned as Nothing after an Information log, while a
            ' read that throws is logged and returns an empty string, so callers need to handle
            ' both. The full header text goes to the Debug log.
            If IsNothing(headers) Then
                createLogEntry(Zenbetra.Common.Logging.LogEntryType.Information, "No headers were found for message with entryId", item.EntryID, Nothing, "", "")
            Else
                createLogEntry(Zenbetra.Common.Logging.LogEntryType.Verbose, String.Format("Retrieved headers Length:{0}", headers.Length), "", Nothing, "", "")
                createLogEntry(Zenbetra.Common.Logging.LogEntryType.Debug, "Retrieved headers", headers, Nothing, "", "")
            End If
        Catch ex As Exception
            headers = String.Empty
            createLogEntry(Zenbetra.Common.Logging.LogEntryType.General_Error, "Error occurred on reading the email headers", "", ex, "", "")
        End Try
        Return headers
    End Function

    Public Shared Function GetEmailHash(item As RDOMail) As ParsedEmailHash
        ' Hashes whatever GetEmailHeaders returns, so a message whose headers can't be read is
        ' hashed from an empty string, or from Nothing when the property read gives Nothing.
        Return FoundationHelper.GetEmailHash(GetEmailHeaders(item))
    End Function

End Class
