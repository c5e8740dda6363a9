''' <summary>
''' Pairs an Outlook EntryID with a flag marking a manual upload, and both values can be set only
''' through the constructor. Equals and GetHashCode compare both fields, so two contexts for the
''' same item and mode count as equal, for example in hash-based collections.
''' </summary>
Public Class EmailUploadMessageContext

    Private _isManual As Boolean
    Private _entryID As String = String.Empty

    Public Sub New(EntryID As String, IsManual As Boolean)
        Me.EntryID = EntryID
        Me.IsManual = IsManual
    End Sub

    Public Property IsManual As Boolean
        Get
            Return _isManual
        End Get
        Private Set(value As Boolean)
            _isManual = value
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

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim rhs As EmailUploadMessageContext = TryCast(obj, EmailUploadMessageContext)
        If rhs Is Nothing Then Return False

        Return _entryID = rhs._entryID And _isManual = rhs._isManual
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return _isManual.GetHashCode Xor _entryID.GetHashCode()
    End Function

End Class
