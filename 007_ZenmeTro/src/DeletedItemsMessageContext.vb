''' <summary>
''' Carries the user name and Outlook EntryID of one deleted item, which
''' OutlookDeletedItemsEventsClass puts on the add-in's DeletionQueue. Both values can be set only
''' through the constructor.
''' </summary>
Public Class DeletedItemsMessageContext

    Private _userName As String = String.Empty
    Private _entryID As String = String.Empty

    Public Sub New(userName As String, EntryID As String)
        Me.UserName = userName
        Me.EntryID = EntryID
    End Sub

    Public Property UserName As String
        Get
            Return _userName
        End Get
        Private Set(value As String)
            _userName = value
        End Set
    End Property

    Public Property EntryID As String
        Get
            Return _entryID
        End Get
        Private Set(value As String)
            _entryID = value
        End Set
    End Property

End Class
