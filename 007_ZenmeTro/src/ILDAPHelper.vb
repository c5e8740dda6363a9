''' <summary>
''' Contract returning email strings from Active Directory for an address and name.
''' </summary>
Public Interface ILDAPHelper
    Function RetrieveEmailsFromAD(ByVal address As String, ByVal name As String) As IEnumerable(Of String)
End Interface
