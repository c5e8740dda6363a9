Imports System.Linq
Imports Zenbetra.Common
Imports Zenbetra.Common.Logging
Imports Zenbetra.Outlook.WPF.Models

Public Class SubmitSupportReport
  Implements ISubmitReport

  Public Sub DoReport(form As Zenbetra.Outlook.WPF.Models.SupportFormData) Implements ISubmitReport.DoReport
    Try
      Dim addinInstance = AddinModule.CurrentInstance
      ' Nothing is sent when the support form isn't open.
      If SupportFormVisible Then
        SupportForm.Close()
        My.LogManager.Local.Info(form.ToString())

        SubmitReport(form)

        ' SubmitReport logs and rethrows its errors, so this message depends only on whether any
        ' non-blank support address is configured.
        If Not Settings.SupportAddresses Is Nothing AndAlso Settings.SupportAddresses.Any(Function(x) Not String.IsNullOrWhiteSpace(x)) Then
          ZenbetraMessageBox("Your report has been successfully submitted to Zenbetra. We will get back to you as soon as possible.", vbInformation + vbOKOnly, "Zenbetra")
        Else
          ZenbetraMessageBox("No support email address has been configured. Please contact your IT administrator.", vbInformation + vbOKOnly, "Zenbetra")
        End If
      End If
    Catch ex As Exception
      ZenbetraMessageBox("Unable to send report, please contact your IT Administrator.", vbInformation + vbOKOnly, "Zenbetra")
      createLogEntry(LogEntryType.Error, "Unable to send report and send it out.", "", ex, "", "")
    End Try
  End Sub

  Private Sub SubmitReport(form As SupportFormData)
    Try
      ' IssueDate.Value throws when no date is set. The catch below logs and rethrows it, and the log range
      ' then runs from the issue date to the current UTC time.
      emailErrorLogs(form.IssueDate.Value, Date.UtcNow, True, form.ToString())
    Catch ex As Exception
      createLogEntry(LogEntryType.Error, "Unable to create a report and send it out.", "", ex, "", "")
      Throw
    End Try
  End Sub

  Public Sub ShowZenbetraMessageBox(message As String) Implements ISubmitReport.ShowZenbetraMessageBox
    ZenbetraMessageBox(message, vbInformation + vbOKOnly, "Zenbetra")
  End Sub
End Class
