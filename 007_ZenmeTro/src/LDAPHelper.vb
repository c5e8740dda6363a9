' Implements ILDAPHelper by passing address and name straight to the LDAP API's distribution-list
' member lookup.
Imports Outlook = Microsoft.Office.Interop.Outlook


Public Class LDAPHelper
    Implements ILDAPHelper

    Public Function RetrieveEmailsFromAD(address As String, name As String) As IEnumerable(Of String) Implements ILDAPHelper.RetrieveEmailsFromAD
        Return Zenbetra.LDAP.LDAPAPI.GetDistributionListMemberEmails(address, name)
    End Function
End Class
