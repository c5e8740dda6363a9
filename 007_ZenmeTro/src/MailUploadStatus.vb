''' <summary>
''' Upload states for a mail, where in Outlook a selection sits, and Outlook major version numbers.
''' </summary>
Friend Enum MailUploadStatus
    AwaitingUpload = 0
    Uploaded       = 1
    DenyUpload     = 2
End Enum

Friend Enum OutlookSelectionLocation
    ViewList = 0 'Normal content view
    ToDoBarTaskList
    ToDoBarAppointmentList
    DailyTaskList
    AttachmentWell
End Enum

Friend Enum OutlookVersion
    vUnknown = 0
    v2000 = 9
    v2002 = 10
    v2003 = 11
    v2007 = 12
    v2010 = 14
    v2013 = 15
    v2016 = 16
End Enum
