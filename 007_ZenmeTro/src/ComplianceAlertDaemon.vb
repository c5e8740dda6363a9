Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json
Imports Redemption
Imports Zenbetra.Common.Logging
Imports Zenbetra.MAPI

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
        Try
            ' The alerts are built in the hidden compliance folder under Drafts
            ' (AutoForwardBackground.sendByUser), made here as OfflineSendDaemon makes its own.
            Dim drafts = MAPIManager.RdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderDrafts)
            Dim alertFolder = If(drafts.Folders.Item(Consts.HiddenFolderNameForComplianceAlerts), drafts.Folders.Add(Consts.HiddenFolderNameForComplianceAlerts, rdoDefaultFolders.olFolderDrafts))
            alertFolder(284426251) = True
            MAPIManager.Context.ComplianceFolderID = alertFolder.EntryID
            MAPIManager.Context.ComplianceStoreID = alertFolder.StoreID
        Catch ex As Exception
            createLogEntry(LogEntryType.Error, "The compliance alerts folder can't be opened", "", ex)
        End Try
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
                ' The user's answer and the warning shown are kept beside the alert, which holds
                ' them out of its JSON.
                entry.Alert.UserSelection = entry.Response
                entry.Alert.MessageType = entry.Action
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
