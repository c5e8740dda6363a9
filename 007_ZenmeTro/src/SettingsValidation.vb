' Shared checks for tenant settings. They return False and log a warning when a value is unusable,
' instead of throwing.
Imports Zenbetra.Common.Logging

Public Class SettingsValidation

    Public Shared Function ValidateTenantUrl(tenantUrl As String) As Boolean
        Dim isValid As Boolean = True
        If String.IsNullOrWhiteSpace(tenantUrl) Then
            isValid = False
            createLogEntry(LogEntryType.Warning, "Fatal Error: Tenant URL is blank.")
        Else
            Dim tenantUri As Uri = Nothing
            ' The URL must parse as an absolute URI with the https scheme. For example, an http
            ' address or a relative path such as tenant/api fails, and the input is logged as
            ' given.
            If Not Uri.TryCreate(tenantUrl, UriKind.Absolute, tenantUri) OrElse
                tenantUri.Scheme <> Uri.UriSchemeHttps Then
                isValid = False
                createLogEntry(LogEntryType.Warning, $"Fatal Error: Tenant URL is not a valid URI.  Invalid input was: {tenantUrl}")
            End If
        End If
        Return isValid
    End Function

    ''' <summary>
    ''' Only a blank or whitespace token fails; the token's format is not checked.
    ''' </summary>
    Public Shared Function ValidateTenantToken(tenantToken As String) As Boolean
        Dim isValid As Boolean = True
        If String.IsNullOrWhiteSpace(tenantToken) Then
            isValid = False
            createLogEntry(LogEntryType.Warning, "Fatal Error: Tenant Token is blank.")
        End If
        Return isValid
    End Function
End Class
