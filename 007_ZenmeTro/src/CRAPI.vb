Imports Zenbetra.API
Imports Zenbetra.API.Model.ApiExternal.GetLastSync
Imports Zenbetra.API.Model.ApiExternal.SyncDownRules
Imports Zenbetra.API.Model.ApiExternal.SyncProgress
Imports Zenbetra.API.Model.Core.V1.SyncedUserCheckin
Imports Zenbetra.API.Model.Core.V1.UpdateEmail

' The service's endpoints as af calls them, each onto the add-in's ApiClient.

Public Class CRAPISettings
    ''' <summary>
    ''' Hands back the client's task without awaiting it, so its result and any exception reach the
    ''' caller only when the caller awaits it. The settings input goes to the synced-user check-in
    ''' call.
    ''' </summary>
    Public Shared Function SettingsPayload(input As SettingsInput) As Task(Of Response)
        Return AddinModule.ZenbetraWebClient.SyncedUserCheckinAsync(input)
    End Function
End Class

Public Class CRAPISyncDownRules
    ''' <summary>
    ''' Same pass-through shape: the rule sync input goes straight to SyncDownRulesAsync.
    ''' </summary>
    Public Shared Function GetSyncDownRulesPayload(input As RuleSyncInput) As Task(Of Response)
        Return AddinModule.ZenbetraWebClient.SyncDownRulesAsync(input)
    End Function
End Class

Public Class CRAPILastSync
    Public Shared Function GetLastSyncPayload(input As LastSyncDateInput) As Task(Of Response)
        Return AddinModule.ZenbetraWebClient.GetLastSyncAsync(input)
    End Function
End Class

Public Class CRAPIUpdateEmail
    ''' <summary>
    ''' The EmailUpload input goes to UploadEmailsAsync, the plural upload call, although this
    ''' method is named for updating email.
    ''' </summary>
    Public Shared Function UpdateEmailPayload(input As EmailUpload) As Task(Of Response)
        Return AddinModule.ZenbetraWebClient.UploadEmailsAsync(input)
    End Function
End Class

Public Class CRAPISyncProgress
    ''' <summary>
    ''' Same pass-through shape: the progress input goes to SyncProgressAsync.
    ''' </summary>
    Public Shared Function SyncProgressPayload(input As SyncProgressInput) As Task(Of Response)
        Return AddinModule.ZenbetraWebClient.SyncProgressAsync(input)
    End Function
End Class
