' Add-in Express item-events handler where only ItemAdd does work; the other overrides are
' intentionally empty. When inbound checking is enabled and a sent mail item is added to the
' watched folder, ItemAdd logs the item's EntryID and resolves its unique email ID through the
' persistence layer. It then queues a DeletedItemsMessageContext on the add-in module and posts an
' ItemDeleted message for later processing. A module-level field holds the last handled ID, so a
' repeated event for the same item is ignored.
Imports System.Runtime.InteropServices.Marshal
Imports Zenbetra.Common.Logging
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Class OutlookDeletedItemsEventsClass
    Inherits AddinExpress.MSO.ADXOutlookItemsEvents

    ''' <summary>
    ''' Shared counter options, so every instance increments the same ItemDeleted_Count metric.
    ''' </summary>
    Private Shared ReadOnly ItemDeletedCounter = New App.Metrics.Counter.CounterOptions() With {.Name = "ItemDeleted_Count", .MeasurementUnit = App.Metrics.Unit.Items}

#Region "CommandBar related methods"

    Public Sub New(ByVal ADXModule As AddinExpress.MSO.ADXAddinModule)
        MyBase.New(ADXModule)
    End Sub
#End Region

    Public Overrides Sub ItemAdd(ByVal Item As Object, ByVal SourceFolder As Object)
        Dim outFolder As Outlook.Folder = Nothing

        Try
            ' AndAlso ensures the late-bound Sent property is read only after the type check
            ' confirms a mail item.
            If Settings.HasInboundCheck AndAlso Not DebuggingFlags.NO_DEFENDER_CHECK AndAlso TypeOf Item Is Outlook._MailItem AndAlso Item.Sent Then

                Dim entryId As String = Item.EntryID

                createLogEntry(LogEntryType.DeletedItemEntryID, "Deleted item entryID", entryId, Nothing, "", "")

                Dim emailId = PersistenceFactory.Instance.GetPersistenceHelper(Item).GetPersistedEmailData(Item).UniqueEmailId

                ' Only the immediately previous ID is remembered, so this suppresses back-to-back
                ' duplicate events, not every repeat.
                If AddinModule.CurrentInstance._deletedItemTracking = emailId Then
                    createLogEntry(LogEntryType.Persistence, "Just deleted this item", emailId, Nothing, "", "")
                    Return
                End If
                AddinModule.CurrentInstance._deletedItemTracking = emailId
                AddinModule.CurrentInstance.DeletionQueue.Enqueue(New DeletedItemsMessageContext(UserName, entryId))

                ' Processing of the queued entry is left to the message handler; this event only
                ' records and signals.
                AddinModule.CurrentInstance.SendMessage(AddinModuleMessages.ItemDeleted)
            End If

        Catch ex As Exception
            createLogEntry(LogEntryType.GeneralError, "General error", "", ex, "", "")
        Finally
            ' The counter increments on every ItemAdd call, including filtered items and calls
            ' that threw.
            AppMetrics.Instance.Measure.Counter.Increment(ItemDeletedCounter)

            If outFolder IsNot Nothing Then
                ReleaseComObject(outFolder)
                outFolder = Nothing
            End If
        End Try

    End Sub


    Public Overrides Sub ItemChange(ByVal Item As Object, ByVal SourceFolder As Object)

    End Sub

    Public Overrides Sub ItemRemove(ByVal SourceFolder As Object)

    End Sub

    Public Overrides Sub BeforeFolderMove(ByVal moveTo As Object, ByVal SourceFolder As Object, ByVal e As AddinExpress.MSO.ADXCancelEventArgs)

    End Sub

    Public Overrides Sub BeforeItemMove(ByVal item As Object, ByVal moveTo As Object, ByVal SourceFolder As Object, ByVal e As AddinExpress.MSO.ADXCancelEventArgs)

    End Sub

End Class
