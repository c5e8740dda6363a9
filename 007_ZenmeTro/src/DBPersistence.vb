Imports Zenbetra.API.Model.Scribe.V1.Emails.Status

''' <summary>
''' Holds no state of its own and hands every IPersistence call straight to DBHelper's shared
''' members.
''' </summary>
Public Class DBPersistence
    Implements IPersistence

    Public Function GetPersistedEmailData(mailItem As Object) As IPersistenceData Implements IPersistence.GetPersistedEmailData
        Return GetPersistenceData(mailItem, AddressOf DBHelper.GetPersistedEmailData)
    End Function

    ''' <summary>
    ''' The saveEmail argument is not passed on, so this differs from GetPersistedEmailData only in
    ''' which DBHelper function builds the property dictionary.
    ''' </summary>
    Public Function GetOrSetPersistedEmailData(mailItem As Object, Optional saveEmail As Boolean = False) As IPersistenceData Implements IPersistence.GetOrSetPersistedEmailData
        Return GetPersistenceData(mailItem, AddressOf DBHelper.GetOrSetPersistedEmailData)
    End Function

    Public Function GetTsEmailStatus(mailItem As Object) As Object Implements IPersistence.GetTsEmailStatus
        Return DBHelper.GetTsEmailStatus(mailItem)
    End Function

    ''' <summary>
    ''' The status calls pass their arguments to DBHelper unchanged and return nothing to the
    ''' caller.
    ''' </summary>
    Public Sub AddTsEmailStatus(mailItem As Object, ByVal emailStatus As Object) Implements IPersistence.AddTsEmailStatus
        DBHelper.AddTsStatus(mailItem, emailStatus)
    End Sub

    Public Sub UpdateTsEmailStatus(mailItem As Object, ByVal emailStatus As Object) Implements IPersistence.UpdateTsEmailStatus
        DBHelper.UpdateTsStatus(mailItem, emailStatus)
    End Sub

    Public Sub DeleteTsEmailStatus(mailItem As Object) Implements IPersistence.DeleteTsEmailStatus
        DBHelper.DeleteTsStatus(mailItem)
    End Sub

    ''' <summary>
    ''' Unlike the COM version, any non-null object goes to the delegate. A key it leaves out (an
    ''' unsupported item, or a getter that failed) reads as empty; Nothing yields empty data.
    ''' </summary>
    Public Function GetPersistenceData(ByVal mailItem As Object, ByVal methodOfDictionaryRetrieval As Func(Of Object, Dictionary(Of DBHelper.MailProperty, String))) As IPersistenceData
        If mailItem IsNot Nothing Then
            ' The padding loop below writes into the very dictionary the delegate returned, not
            ' into a copy of it.
            Dim mailItemProperites = methodOfDictionaryRetrieval.Invoke(mailItem)

            ' Padding every MailProperty member means none of the indexer reads that follow can
            ' throw KeyNotFoundException. For example, if the delegate returns only EntryId, then
            ' TsEmailId, SearchKey and the rest are added as String.Empty before they are read.
            For Each key As DBHelper.MailProperty In [Enum].GetValues(GetType(DBHelper.MailProperty))
                If Not mailItemProperites.ContainsKey(key) Then mailItemProperites(key) = String.Empty
            Next
            ' Each property reads its matching key, so callers get empty strings rather than
            ' Nothing for anything DBHelper did not supply.
            Return New PersistenceData With {
                .EntryId = mailItemProperites(DBHelper.MailProperty.EntryId),
                .TsEmailId = mailItemProperites(DBHelper.MailProperty.TsEmailId),
                .SearchKey = mailItemProperites(DBHelper.MailProperty.SearchKey),
                .MessageId = mailItemProperites(DBHelper.MailProperty.MessageId),
                .EmailHash = mailItemProperites(DBHelper.MailProperty.EmailHash),
                .EmailHashVersion = mailItemProperites(DBHelper.MailProperty.EmailHashVersion)
                }
        End If

        ' All six properties are set explicitly, so this result has the same all-strings shape as
        ' the padded one above.
        Return New PersistenceData With {
                .EntryId = String.Empty,
                .SearchKey = String.Empty,
                .TsEmailId = String.Empty,
                .MessageId = String.Empty,
                .EmailHash = String.Empty,
                .EmailHashVersion = String.Empty
                }
    End Function
End Class
