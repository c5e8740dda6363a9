' Implements IPersistence for Outlook items by delegating status storage to COMHelper and building
' identification records from the item itself. GetPersistedEmailData and
' GetOrSetPersistedEmailData both route through GetPersistenceData and differ only in which
' COMHelper function supplies the TsEmailId. The record combines the EntryID, search key, message
' ID and a header hash with its version.
Imports Zenbetra.API.Model.Scribe.V1.Emails.Status
Imports ElveNix.IO
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Class COMPersistence
    Implements IPersistence

    ''' <summary>
    ''' Uses COMHelper.GetTsEmailId to read the identifier.
    ''' </summary>
    Public Function GetPersistedEmailData(mailItem As Object) As IPersistenceData Implements IPersistence.GetPersistedEmailData
        Return GetPersistenceData(mailItem, AddressOf COMHelper.GetTsEmailId)
    End Function

    ''' <summary>
    ''' Identical to the method above except that COMHelper.GetOrSetTsEmailId produces the
    ''' identifier.
    ''' </summary>
    Public Function GetOrSetPersistedEmailData(mailItem As Object, Optional saveEmail As Boolean = False) As IPersistenceData Implements IPersistence.GetOrSetPersistedEmailData
        Return GetPersistenceData(mailItem, AddressOf COMHelper.GetOrSetTsEmailId)
    End Function

    Public Function GetTsEmailStatus(mailItem As Object) As Object Implements IPersistence.GetTsEmailStatus
        Return COMHelper.getTsEmailStatus(mailItem)
    End Function

    Public Sub AddTsEmailStatus(mailItem As Object, ByVal emailStatus As Object) Implements IPersistence.AddTsEmailStatus
        COMHelper.AddTsStatusUserProperty(mailItem, emailStatus)
    End Sub

    Public Sub UpdateTsEmailStatus(mailItem As Object, ByVal emailStatus As Object) Implements IPersistence.UpdateTsEmailStatus
        COMHelper.UpdateTsStatusUserProperty(mailItem, emailStatus)
    End Sub

    Public Sub DeleteTsEmailStatus(mailItem As Object) Implements IPersistence.DeleteTsEmailStatus
        COMHelper.DeleteTsStatusUserProperty(mailItem)
    End Sub

    ''' <summary>
    ''' Get Email information from item
    ''' </summary>
    ''' <param name="mailItem"></param>
    ''' <param name="methodOfIdRetrieval"></param>
    ''' <returns></returns>
    Public Function GetPersistenceData(ByVal mailItem As Object, ByVal methodOfIdRetrieval As Func(Of Object, String)) As IPersistenceData
        ' Anything that is not a MailItem, including Nothing, skips to the all-empty record at the
        ' end instead of throwing.
        Dim o = TryCast(mailItem, Outlook.MailItem)
        'We dont care about other item types
        If o IsNot Nothing Then
            Dim headers As String = COMHelper.GetEmailHeaders(mailItem)

            ' The hash comes from the raw header text, and its version is stored beside it so
            ' hashes made by different strategies can be told apart.
            Dim parsedEmailHash As ParsedEmailHash = FoundationHelper.GetEmailHash(headers)

            Return New PersistenceData With {
                .EntryId = o.EntryID,
                .TsEmailId = methodOfIdRetrieval.Invoke(o),
                .SearchKey = COMHelper.GetPRSearchKey(o),
                .MessageId = COMHelper.GetMessageId(o, String.Empty),
                .EmailHash = parsedEmailHash.Hash,
                .EmailHashVersion = parsedEmailHash.Version
                }
        End If

        ' Callers always receive a record and never Nothing; every field is an empty string when
        ' the item is not a mail item.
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
