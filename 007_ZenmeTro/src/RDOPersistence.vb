''' <summary>
''' Implements persistence for Redemption mail objects, casting the item and delegating status reads
''' and writes to RDOHelper. Both email-data getters share GetPersistenceData and differ only in the
''' delegate passed for the TsEmailId, RDOHelper.GetTsEmailID or RDOHelper.GetOrSetTsEmailID. The
''' returned record bundles the entry ID, search key, message ID, and a header-derived hash with its
''' version.
''' </summary>
Public Class RDOPersistence
    Implements IPersistence

    Public Function GetPersistedEmailData(mailItem As Object) As IPersistenceData Implements IPersistence.GetPersistedEmailData
        Return GetPersistenceData(mailItem, AddressOf RDOHelper.GetTsEmailID)
    End Function

    Public Function GetOrSetPersistedEmailData(mailItem As Object, Optional saveEmail As Boolean = False) As IPersistenceData Implements IPersistence.GetOrSetPersistedEmailData
        Return GetPersistenceData(mailItem, AddressOf RDOHelper.GetOrSetTsEmailID)
    End Function

    ''' <summary>
    ''' These casts throw if the item is not an RDOMail or the status is not an EmailStatus.
    ''' GetPersistenceData, by contrast, tolerates other types.
    ''' </summary>
    Public Function GetTsEmailStatus(mailItem As Object) As Object Implements IPersistence.GetTsEmailStatus
        Return RDOHelper.getTsEmailStatus(CType(mailItem, Redemption.RDOMail))
    End Function

    Public Sub AddTsEmailStatus(mailItem As Object, emailStatus As Object) Implements IPersistence.AddTsEmailStatus
        RDOHelper.AddTsStatusUserProperty(CType(mailItem, Redemption.RDOMail), CType(emailStatus, Zenbetra.API.Model.Scribe.V1.Emails.Status.EmailStatus))
    End Sub

    Public Sub UpdateTsEmailStatus(mailItem As Object, emailStatus As Object) Implements IPersistence.UpdateTsEmailStatus
        RDOHelper.UpdateTsStatusUserProperty(CType(mailItem, Redemption.RDOMail), CType(emailStatus, Zenbetra.API.Model.Scribe.V1.Emails.Status.EmailStatus))
    End Sub

    Public Sub DeleteTsEmailStatus(mailItem As Object) Implements IPersistence.DeleteTsEmailStatus
        RDOHelper.DeleteTsStatusUserProperty(CType(mailItem, Redemption.RDOMail))
    End Sub

    Public Function GetPersistenceData(mailItem As Object, methodOfIdRetrieval As Func(Of Object, String)) As IPersistenceData
        ' TryCast gives Nothing for any other type, which selects the empty-record branch below.
        Dim rdoMail As Redemption.RDOMail = TryCast(mailItem, Redemption.RDOMail)

        If rdoMail IsNot Nothing Then
            ' The hash and its version come from one ParsedEmailHash built from the mail's
            ' headers, so the two fields always describe the same computation.
            Dim hash As ElveNix.IO.ParsedEmailHash = FoundationHelper.GetEmailHash(RDOHelper.GetEmailHeaders(rdoMail))
            Return New PersistenceData With {
                .EntryId = rdoMail.EntryID,
                .TsEmailId = methodOfIdRetrieval.Invoke(rdoMail),
                .SearchKey = RDOHelper.GetPRSearchKey(rdoMail),
                .MessageId = RDOHelper.GetMessageId(rdoMail, String.Empty),
                .EmailHash = hash.Hash,
                .EmailHashVersion = hash.Version
            }
        Else
            ' Non-RDOMail input, including Nothing, yields a record whose fields are all empty
            ' strings instead of raising an error.
            Return New PersistenceData With {
                .EntryId = String.Empty,
                .SearchKey = String.Empty,
                .TsEmailId = String.Empty,
                .MessageId = String.Empty,
                .EmailHash = String.Empty,
                    .EmailHashVersion = String.Empty
            }
        End If
    End Function
End Class
