''' <summary>
'''     Defines the status flags that are set on an email message object
''' Values taken from: https://docs.microsoft.com/en-us/office/client-developer/outlook/mapi/pidtagmessageflags-canonical-property
''' </summary>
<Flags()>
Enum MSGFLAGS As ULong
    MSGFLAG_READ = &H1
    MSGFLAG_UNMODIFIED = &H2
    MSGFLAG_SUBMIT = &H4
    MSGFLAG_UNSENT = &H8
    MSGFLAG_HASATTACH = &H10
    MSGFLAG_FROMME = &H20
    MSGFLAG_ASSOCIATED = &H40
    MSGFLAG_RESEND = &H80
    MSGFLAG_RN_PENDING = &H100
    MSGFLAG_NRN_PENDING = &H200
End Enum
