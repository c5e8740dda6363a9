' Handles items added to a watched Outlook folder. A sent mail is queued by entry ID on the
' add-in's upload worker when settings allow it and its search key differs from the checker's last
' one. A message announcing the queued item is then posted. The other folder and item events do
' nothing.
Imports AddinExpress.MSO
Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Interop
Imports Zenbetra.MAPI
Imports Zenbetra.Common.Extensions
Imports Zenbetra.Common.Logging


Public Class OutlookSentItemsEventsClass
    Inherits ADXOutlookItemsEvents

    Public Sub New(ADXModule As AddinExpress.MSO.ADXAddinModule)
        MyBase.New(ADXModule)
    End Sub

    ''' <summary>
    ''' Non-mail items are ignored. The entry ID is read from the Outlook item before any Redemption
    ''' wrapper exists, so it can be logged and queued.
    ''' </summary>
    Public Overrides Sub ItemAdd(item As Object, sourceFolder As Object)
        If TypeOf item Is _MailItem Then
            Dim entryID As String = CStr(item.EntryID)

            Dim rdo As Redemption.RDOMail = Nothing
            createLogEntry(LogEntryType.DEBUG, "Sent item entryID", entryID)
            Try
                ' If new upload queuing or sync permission is off, only a debug line is written.
                ' If no inbound check applies, nothing is queued and nothing is logged.
                If Settings.UseNewUploadQueuing AndAlso Settings.IsAllowedToSync Then
                    If Settings.HasInboundCheck AndAlso Not DebuggingFlags.NO_DEFENDER_CHECK Then

                        If CBool(item.Sent) = True Then
                            rdo = CType(MAPIManager.RdoSession.GetRDOObjectFromOutlookObject(item), Redemption.RDOMail)
                            ' A mail whose search key equals Checker.LastCheckEmailPRSearchKey is
                            ' not queued; every other sent mail is.
                            If RDOHelper.GetPRSearchKey(rdo) <> Checker.LastCheckEmailPRSearchKey Then
                                ' The entry is queued before message SendReceiveEmailUploadItemQueued is posted.
                                AddinModule.CurrentInstance.SendReceiveEmailUploadWorker.UploadQueue.Enqueue(New EmailUploadMessageContext(entryID, True))
                                AddinModule.CurrentInstance.SendMessage(AddinModuleMessages.SendReceiveEmailUploadItemQueued)
                            End If
                        End If
                    End If

                Else
                    createLogEntry(LogEntryType.DEBUG, $"Did not sync due to: {NameOf(Settings.UseNewUploadQueuing)}: {Settings.UseNewUploadQueuing}, {NameOf(Module1.CanSync)}: {CanSync}")
                End If
            Catch e As System.Exception
                createLogEntry(LogEntryType.ERR, "General error", "", e)
            Finally
                ' The wrapper is assigned only for sent mails. It is released only when it was
                ' created, including when an exception has been logged.
                If rdo IsNot Nothing Then
                    rdo.ReleaseComObject()
                End If
            End Try

        End If
    End Sub

    Public Overrides Sub ItemChange(Item As Object, SourceFolder As Object)
        ' nothing to do
    End Sub

    Public Overrides Sub ItemRemove(SourceFolder As Object)
        '   nothing to do
    End Sub
    Public Overrides Sub BeforeFolderMove(moveTo As Object, SourceFolder As Object, e As AddinExpress.MSO.ADXCancelEventArgs)
        'do nothing
    End Sub
    Public Overrides Sub BeforeItemMove(item As Object, moveTo As Object, SourceFolder As Object, e As AddinExpress.MSO.ADXCancelEventArgs)
        'do nothing
    End Sub

End Class
