Public Enum SyncMethod
    MAPI = 0
    OOM
    ICS
    UNKNOWN
End Enum

''' <summary>
''' Names for the encapsulated functions that check email addresses
''' </summary>
Public Enum CheckEmailMethodUsed
    RDO_Live = 0
    RDO_Background
    OOM_Live
End Enum

Public Enum CheckEmailStrategy
    RDO_Live = 0
    RDO_Offline_RDO_Live
    OOM_Live
    RDO_Offline_OOM_Live
End Enum
