' Static wrappers that hash an email's header text with EmailHashParser, using either its default
' strategy or a given IEmailHash.
Imports ElveNix
Imports ElveNix.IO
Imports ElveNix.Crypto

Public Class FoundationHelper

    Public Shared Function GetEmailHash(ByVal headers As String) As ParsedEmailHash
        Return New EmailHashParser().Parse(headers)
    End Function


    Public Shared Function GetEmailHash(ByVal headers As String, ByVal hashStrategy As IEmailHash) As ParsedEmailHash
        Return New EmailHashParser().Parse(headers, hashStrategy)
    End Function

End Class
