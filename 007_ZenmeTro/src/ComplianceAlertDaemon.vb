Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json
Imports Zenbetra.Common.Logging

''' <summary>
''' Sends the compliance alerts the checker saved to disk (a .msg and its .json entry, see
''' RDOHelper.SaveComplianceAlert) once the connection is up, then removes both files.
''' </summary>
Public Class ComplianceAlertDaemon

    Public Shared ReadOnly Property AlertsFolder As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "ZenmeTro",
                                FixIllegalFolderName(UserName), Consts.HiddenFolderNameForComplianceAlerts)
        End Get
    End Property

    Public Shared Sub Run(parameter As Object)
        Dim token As CancellationToken
        If parameter IsNot Nothing Then token = CType(parameter, CancellationToken)
        While Not token.IsCancellationRequested
            AddinModule.CurrentInstance.ComplianceManualEvent.WaitOne(TimeSpan.FromSeconds(30))
            If token.IsCancellationRequested Then Exit While
            If InternetConnectionWatcher.IsInternetAvailable = True Then SendSavedAlerts()
            token.WaitHandle.WaitOne(TimeSpan.FromSeconds(Consts.DaemonWaitTimeout))
        End While
    End Sub

    Public Shared Sub SendSavedAlerts()
        If Not Directory.Exists(AlertsFolder) Then Return
        For Each entryFile In Directory.GetFiles(AlertsFolder, "*.json")
            Try
                Dim entry = JsonConvert.DeserializeObject(Of ZenmeTroAPI.af.ComplianceEntry)(File.ReadAllText(entryFile))
                Dim msgFile = Path.ChangeExtension(entryFile, ".msg")
                AutoForwardBackground.sendLog(entry.SourceMsgID, entry.Alert, AlertType.Compliance, entry.Response <> "no", msgFile)
                File.Delete(msgFile)
                File.Delete(entryFile)
            Catch ex As Exception
                createLogEntry(LogEntryType.Error, "Sending a saved compliance alert failed", entryFile, ex)
            End Try
        Next
    End Sub

End Class
