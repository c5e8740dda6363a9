Imports Zenbetra.API.Model.Scribe.V1.Emails.Status
Imports Zenbetra.Outlook.Filters

''' <summary>
''' xUnit creates a new instance of this class for each test, so _finished starts empty in every
''' one.
''' </summary>
Public Class EmailStatusPollerTests

    Private ReadOnly _finished As New List(Of Dictionary(Of String, EmailStatus))

    Private Function NewPoller(keepAlive As Boolean) As EmailStatusPoller
        StandIn.UseStandIn()
        ' Every finished batch is appended to _finished. The keep-alive function returns the same
        ' given value for every entry id.
        Return New EmailStatusPoller(AddinModule.ZenbetraWebClient, ZenmeTro.My.LogManager.Remote, ZenmeTro.My.LogManager.Local,
                                     Sub(data) _finished.Add(data), Function(entryId) keepAlive,
                                     60000, 1000, 150, AppMetrics.Instance)
    End Function

    <Fact>
    Public Sub AQueuedEmailComesBackWithItsStatusUnderItsEntryId()
        Dim poller = NewPoller(False)
        poller.AddRangeToQueue(New Dictionary(Of String, String) From {{"entry-1", "unknown-email-1"}})

        poller.PollOnce()
        ' The poller's own thread may take the item first; its callback then comes a moment later.
        Dim deadline = DateTime.UtcNow.AddSeconds(30)
        While _finished.Count = 0 AndAlso DateTime.UtcNow < deadline
            System.Threading.Thread.Sleep(50)
        End While

        Dim data = Assert.Single(_finished)
        Assert.Equal(EmailStatusType.NotFound, data("entry-1").Status)
        ' An unknown email comes back as NotFound, keyed by its entry id, and it leaves the queue.
        Assert.Equal(0, poller.QueuedCount)
    End Sub

    <Fact>
    Public Sub ADelayedEmailIsNotPolledBeforeItsTime()
        Dim poller = NewPoller(False)
        ' The second argument delays the item by 60000, so an immediate PollOnce must leave it
        ' queued with no callback.
        poller.AddRangeToQueue(New Dictionary(Of String, String) From {{"entry-2", "unknown-email-2"}}, 60000)

        poller.PollOnce()

        Assert.Empty(_finished)
        Assert.Equal(1, poller.QueuedCount)
    End Sub

    <Fact>
    Public Sub CleaningAStatusGoesOnPastATriggerWithoutActions()
        ' The first trigger keeps its default TriggerActions. The second has a WarningPane action
        ' followed by a LabelAlert action.
        Dim status As New EmailStatus With {.FilterTriggers = New System.Collections.ObjectModel.ObservableCollection(Of FilterTrigger) From {
            New FilterTrigger(),
            New FilterTrigger With {.TriggerActions = New System.Collections.ObjectModel.ObservableCollection(Of TriggerAction) From {
                New TriggerAction With {.Action = TriggerActionType.WarningPane, .Message = "pane"},
                New TriggerAction With {.Action = TriggerActionType.LabelAlert, .Message = "label"}}}}}

        Dim cleaned = AddinModule.cleanTriggerActions(status)

        ' After cleaning, the second trigger keeps only its LabelAlert action, which shows the
        ' first trigger did not stop the cleaning.
        Assert.Equal(TriggerActionType.LabelAlert, Assert.Single(cleaned.FilterTriggers(1).TriggerActions).Action)
    End Sub

End Class
