Imports System.Windows.Markup
Imports NLog
Imports QueuedBackgroundWorker
Imports Zenbetra.API.Model.Scribe.V1.Emails
Imports Logger = Zenbetra.Common.Logging.Logger
Imports LogEntryType = Zenbetra.Common.Logging.LogEntryType
Imports Zenbetra.Common.Logging
Imports System.Threading.Thread
Imports OutlookUtils.Util.Extensions

Partial Class AddinModule
    ''' <summary>
    ''' Shared, so it is created once and used by every instance.
    ''' </summary>
    Private Shared _logger As Zenbetra.Common.Logging.Logger = New Zenbetra.Common.Logging.Logger()

    ''' <summary>
    ''' This function is called with each item changed to generate the notification string
    ''' </summary>
    ''' <param name="recipient">The changed/selected email address text</param>
    Private Function GetFingerprintingNotification(ByVal recipient As String) As String
        ' Always returns an empty string, whatever the recipient.
        Return ""
    End Function

    ''' <summary>
    ''' Has no body, so calling it leaves every status panel unchanged.
    ''' </summary>
    Public Shared Sub UpdateZenbetraStatusPanels()
        ' No Operation
    End Sub

End Class
