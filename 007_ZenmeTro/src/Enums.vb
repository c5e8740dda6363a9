Public Enum PanelStyle

    zenbetraDefault

End Enum

Public Enum PanelTemplate

    zenbetraSimple

    zenbetraFull

    zenbetraEmpty

End Enum

Public Enum SQLiteSetting

    Off = 0

    Roaming = 1

    Local = 2

End Enum

Public Enum AddinModuleMessages As Integer

    ItemQueued = 16385

    ProcessOfflineComposedMails

    CheckForUpdates

    GetProductsFinished

    ResetCleanUpTimer

    InternetConnectionTurnedOn

    InternetConnectionTurnedOff

    RunSendRecieveEmailSyncTimer

    RunSendRecieveEmailSyncTimerQuickly

    ResumeStatisticsDaemon = 16400

    PauseStatisticsDaemon

    ProcessComplianceItems

    InitializeTimers

    StartSendRecieve

    DefenderRibbonEnabled

    InitializeDaemons

    ShowNonexistantMessageActionResponse = 16408

    ShowUnsupportedItemMessage

    InvalidateDefenderUI = 16416

    UpdateDefenderState

    ItemDeleted

    CreateTrayIcon

    EmailUploadItemQueued = 16421 'This message contains the Option seg containing the ID of the newly added EmailUpload item

    EmailSyncStart

    OfflineStateChanged

    SendReceiveEmailUploadItemQueued

    ClickedEmailUploadItemQueued

    UpdateDefenderUI = 16432

    ForceResync

End Enum

''' <summary>
''' Messages the item-send path posts to the add-in module, beside AddinModuleMessages.
''' </summary>
Public Enum SendMessages As Integer

    Calendar_Item_Sending = 16448

    Calendar_Item_Options_Updated

End Enum

''' <summary>
''' The timings Outlook records for an add-in under its resiliency key.
''' </summary>
Public Enum OutlookActivityTimings

    Startup

    Shutdown

    FolderSwitch

    ItemLoad

End Enum
