Imports Zenbetra.Common.Logging

''' <summary>
''' Plain holder for the values DBPersistence copies out of DBHelper's dictionary; only
''' UniqueEmailId is computed, afresh on every read.
''' </summary>
Public Class PersistenceData
    Implements IPersistenceData

    Public Property SearchKey As String Implements IPersistenceData.SearchKey
    Public Property EntryId As String Implements IPersistenceData.EntryId
    Public Property TsEmailId As String Implements IPersistenceData.TsEmailId
    Public Property MessageId As String Implements IPersistenceData.MessageId
    Public Property EmailHash As String Implements IPersistenceData.EmailHash
    Public Property EmailHashVersion As String Implements IPersistenceData.EmailHashVersion

    ''' <summary>
    ''' Preference order is ts email ID, then email hash, then search key. Whitespace-only values
    ''' count as absent, and the search key is returned even when empty.
    ''' </summary>
    Public ReadOnly Property UniqueEmailId As String Implements IPersistenceData.UniqueEmailId
        Get
            ' Every read writes one log entry naming the source chosen. For example, TsEmailId "
            ' " and EmailHash "abc" skip the first branch, log the email_hash message and return
            ' "abc".
            If Not String.IsNullOrWhiteSpace(TsEmailId) Then
                createLogEntry(LogEntryType.Persistence, "Value found for ts-email-id, using that to identify email.", "", Nothing, "", "")
                Return TsEmailId
            Else
                If Not String.IsNullOrWhiteSpace(EmailHash) Then
                    createLogEntry(LogEntryType.Persistence, "Value found for email_hash, using that to identify email.", "", Nothing, "", "")
                    Return EmailHash
                End If
            End If

            ' Reached only when both earlier values are blank; the message still says a value was
            ' found, and the result is Nothing if SearchKey was never set.
            createLogEntry(LogEntryType.Persistence, "Value found for search_key, using that to identify email.", "", Nothing, "", "")
            Return SearchKey
        End Get
    End Property

End Class
