' Collects the add-in's fixed values in one class: limits and delays, attachment size caps, thread
' and hidden-folder names, MAPI property identifiers in both integer and schema-path form, Win32
' message ids, user-facing texts and the metrics log path. Const members are copied into each
' referencing assembly at compile time, so a changed value reaches other assemblies only after
' they are rebuilt. The two Shared ReadOnly fields are instead computed once, when the class is
' first used.
Imports System.IO

Public Class Consts

   Public Const DaemonWaitTimeout As Integer = 5
   Public Const DaemonBackgroundCheckDisabled As Integer = 60000
   Public Const SPENT_OFFLINE_MINUTES As Integer = 5

   ''' <summary>
   ''' Typed As Object, so the TimeSpan is boxed and callers must convert it back; it is Shared
   ''' ReadOnly because a TimeSpan cannot be a Const.
   ''' </summary>
   Public Shared ReadOnly MetricsReportingDefaultInterval As Object = TimeSpan.FromSeconds(10)

   'URLs
   Public Const ZenbetraSupportAddress As String = "Support Team <support@vendor.example>"

   'Encription
   Public Const ZenbetraSupportLogFilesLKey As String = "<LOG_FILES_PASSWORD>"

   'file system folder constants
   Public Const ApplicationDataAddinFolderName As String = "ZenmeTro"

   'defender constants
   Public Const DefenderEmptyTemplate As String = "zenbetraEmpty"
   Public Const DefenderFullTemplate As String = "zenbetraFull"
   Public Const DefenderExpandableTemplate As String = "zenbetraExpandable"
   Public Const DefenderSimpleTemplate As String = "zenbetraSimple"
   Public Const DefenderButtonsUpTemplate As String = "zenbetraFullButtonsUp"

   'MsgBox properties
   Public Const OutlookWndClassName As String = "rctrl_renwnd32"
   ''' <summary>
   ''' These are standard Win32 window message ids: WM_CLOSE asks a window to close, WM_SIZE reports
   ''' a size change and WM_PAINT requests a repaint.
   ''' </summary>
   Public Const WM_CLOSE As Integer = &H10
   Public Const WM_SIZE As Integer = &H5
   Public Const WM_PAINT As Integer = &HF
   ''' <summary>
   ''' Index for GetWindowLong and SetWindowLong that selects the window procedure, which is how a
   ''' window is subclassed to intercept messages such as those above.
   ''' </summary>
   Public Const GWL_WNDPROC As Integer = (-4)
   Public Const MSG_BOX_MESSAGE As String = "You have messages in your Zenbetra Outbox waiting to be sent. If you exit now, they won't be sent until the next time you start Outlook."

   'Loop max count
   Public Const LOOP_MAX_COUNT As Integer = 100

   'email config
   Public Const MaxNumberOfAttachments As Integer = 100
   ''' <summary>
   ''' The 20L literal makes the product Long: 20 × 1024 × 1024 = 20,971,520 bytes, which is 20 MiB
   ''' for all attachments together.
   ''' </summary>
   Public Const MaxTotalAttachmentsSize As Long = 20L * 1024 * 1024
   ''' <summary>
   ''' Integer division of the total by 8 gives 20,971,520 \ 8 = 2,621,440 bytes (2.5 MiB) per
   ''' attachment, so eight attachments of the maximum size fill the total.
   ''' </summary>
   Public Const MaxAttachmentSize As Long = (20L * 1024 * 1024) \ 8

   'application settings

   Public Const StatisticsGatheringDefaultInterval As Integer = 0

   'stats names
   Public Const Zenbetra As String = "Zenbetra"

   'thread names
   Public Const OfflineSendThreadName As String = "OfflineSendDaemon"
   Public Const ComplianceSendThreadName As String = "ComplianceSendDaemon"
   Public Const StatisticsLogThreadName As String = "StatisticsDaemon"
   Public Const ReportItemsThreadName As String = "ReportItemsDaemon"
   ''' <summary>
   ''' Unlike the thread names above, these two values repeat the constant's own name instead of
   ''' ending in Daemon.
   ''' </summary>
   Public Const EmailUploadThreadName As String = "EmailUploadThreadName"
   Public Const EmailSyncThreadName As String = "EmailSyncThreadName"


   'user properties
   Public Const UP_OfflineSentItem_Marker As String = "OfflineSentItem"

   'hidden folder names for auditing
   Public Const HiddenFolderNameForComplianceAlerts As String = "Zenbetra Compliance Alerts"

   'Zenbetra Scanning folder (scanning in progress while sending)
   Public Const HiddenFolderNameForDefferedEmails As String = "Zenbetra Scanning"

   'Zenbetra Logs folder (holds the meta logs of this user mailbox)
   Public Const HiddenFolderNameForLogs As String = "Zenbetra Debug Logs"

   'new syncing constant
   Public Const NewSyncingReconnectDelay As Integer = 5000
   ''' <summary>
   ''' The delayed start (7000) is longer than the regular delay (5000), while the more-to-sync
   ''' value (1000) is shorter than both.
   ''' </summary>
   Public Const SendRecieveTimerDelay As Integer = 5000
   Public Const SendRecieveTimerDelayedStart As Integer = 7000
   Public Const SendRecieveTimerDelayedStartMoreToSync As Integer = 1000

   'timeout consts
   Public Const TIMEOUT_ONLINE_DEFAULT As Integer = 1500
   Public Const TIMEOUT_OFFLINE_API_SCALE As Integer = 5
   Public Const TIMEOUT_MIN As Integer = 300
   Public Const TIMEOUT_OFFLINE_TASK_SCALE As Integer = 7
   Public Const WEB_CALLS_RETRY_NUMBER As Integer = 6

   'connectivity constatns
   Public Const WINREG_MACHINE_GUID_PATH As String = "SOFTWARE\\Microsoft\\Cryptography"
   Public Const WINREG_MACHINE_GUID_KEY As String = "MachineGuid"
   Public Const WebAddressZenbetra As String = "https://www.vendor.example"
   Public Const WebAddressGoogle As String = "https://www.google.com"
   Public Const WebAddressGoogleUK As String = "https://www.google.co.uk"
   Public Const IP_Google_PublicDNS_A As String = "8.8.8.8"
   Public Const IP_Google_PublicDNS_B As String = "8.8.4.4"
   Public Const OfflineComposedItemsDelay As Integer = 5000

   'data format constatns
   Public Const DateTimeFormatANSI As String = "yyyy-MM-dd HH:mm:ss"

#Region "MailItem properties"
   ''' <summary>
   ''' Integer MAPI property tags for APIs that take numeric tags; several of these properties also
   ''' appear below as schema-path strings, for APIs that address properties by name.
   ''' </summary>
   Public Const MAPI_PR_LAST_MODIFICATION_TIME As Integer = &H30080040
   Public Const MAPI_PR_CLIENT_SUBMIT_TIME As Integer = &H390040
   Public Const MAPI_PR_MESSAGE_DELIVERY_TIME As Integer = &HE060040
   Public Const MAPI_PR_CHANGE_KEY As Integer = &H65E20102
   Public Const MAPI_PR_SOURCE_KEY As Integer = &H65E00102
   Public Const MAPI_PR_SUBJECT_W As Integer = &H37001F
   Public Const MAPI_PR_ENTRYID As Integer = &HFFF0102
   Public Const MAPI_PR_DISPLAY_NAME_W As Integer = &H3001001F
   Public Const MAPI_PR_STORE_ENTRYID As Integer = &HFFB0102
   Public Const MAPI_PR_SEARCH_KEY As Integer = &H300B0102


   'official properties to be used in sent and unsent items
   Public Const PR_SENT_REPRESENTING_EMAIL_ADDRESS As String = "http://schemas.microsoft.com/mapi/proptag/0x0065001F"
   Public Const PR_IN_REPLY_TO_ID_W As String = "http://schemas.microsoft.com/mapi/proptag/0x1042001F"
   Public Const PR_INTERNET_MESSAGE_ID_W As String = "http://schemas.microsoft.com/mapi/proptag/0x1035001F"
   Public Const PR_MESSAGE_DELIVERY_TIME As String = "http://schemas.microsoft.com/mapi/proptag/0x0E060040"
   Public Const PR_CLIENT_SUBMIT_TIME As String = "http://schemas.microsoft.com/mapi/proptag/0x00390040"
   Public Const EMAIL_TYPE As String = "http://schemas.microsoft.com/mapi/proptag/0x001A001F"
   Public Const EMAIL_BODY As String = "http://schemas.microsoft.com/mapi/proptag/0x1000001F"
   Public Const PR_RECALL_TIME As String = "http://schemas.microsoft.com/mapi/proptag/0x818D0040"       'indicates that reading the email could result in a recall of another mail by Outlook - exchange set value on the incoming mail
   Public Const PR_MESSAGE_FLAGS As String = "http://schemas.microsoft.com/mapi/proptag/0x0E070003"
   Public Const PR_AUTO_RESPONSE_SUPRESS As String = "http://schemas.microsoft.com/mapi/proptag/0x3FDF0003"
   ''' <summary>
   ''' Named properties under one property-set GUID, addressed by name rather than by tag.
   ''' </summary>
   Public Const PR_AUTO_SUBMITTED As String = "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/Auto-Submitted"
   Public Const PR_SEARCH_KEY As String = "http://schemas.microsoft.com/mapi/proptag/0x300B0102"

   Public Const PR_TRANSPORT_MESSAGE_HEADERS As String = "http://schemas.microsoft.com/mapi/proptag/0x007D001F"
   Public Const PID_TAG_RECEIVED_REPRESENTING_SMTP_ADDRESS As String = "http://schemas.microsoft.com/mapi/proptag/0x5D08001F"
   Public Const PR_MAIL_HEADER_TAG As String = "http://schemas.microsoft.com/mapi/proptag/0x007D001E"
   Public Const PR_COMMENT As String = "http://schemas.microsoft.com/mapi/proptag/0x3004001F"

   Public Const PR_ZENMETRO_CHECKED As String = "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-ZenmeTroChecked"
   ''' <summary>
   ''' Equal to the final segment of PR_ZENMETRO_CHECKED, just as UP_TS_tracking_ID matches the last
   ''' segment of PR_TS_tracking_ID.
   ''' </summary>
   Public Const UP_ZENMETRO_CHECKED As String = "X-ZenmeTroChecked"
   Public Const PR_TS_EMAIL_ID As String = "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-TS-Email-Id"
   Public Const PR_TS_tracking_ID As String = "http://schemas.microsoft.com/mapi/string/{00020386-0000-0000-C000-000000000046}/X-TS-tracking-ID"
   Public Const UP_TS_tracking_ID As String = "X-TS-tracking-ID"

   Public Const SYNC_COUNT_PROPERTY_NAME As String = "ZenbetraSyncCount"
   Public Const REPLY_TS_EMAIL_ID As String = "TSReplyEmailId"

   Public Const hideFlag As String = "http://schemas.microsoft.com/mapi/proptag/0x10F4000B"
#End Region

   'log types
   Public Const LogTypeAll As String = "all"
   Public Const LogTypeDebug As String = "debug"
   Public Const LogTypeAutocomplete As String = "autocomplete"
   Public Const LogTypeOutlook As String = "outlook"

   ''' <summary>
   ''' An HTML fragment in which each doubled quote stands for one literal quote; the fragment
   ''' carries its own closing body tag.
   ''' </summary>
   Public Const Sig As String = "<br><br><span style=""font-family:Arial; Font-size:10.0pt""> <a href=""http://www.vendor.example/?enc=true&qtc=815"";"">Zenbetra</a> has scanned the contents of this email and approved the recipients for sending.<br> </span></body>"

   ''' <summary>
   ''' A Const can join literals and vbCrLf with &amp; because every operand is a constant; each
   ''' option line is preceded by a blank line.
   ''' </summary>
   Public Const recheck_message As String = "Caution! Zenbetra server cannot be reached to check your email, please select one of the below options." & vbCrLf & vbCrLf &
   vbCrLf & "CHECK: Try to check again" & vbCrLf &
   vbCrLf & "SEND: Continue sending the email without checking" & vbCrLf &
   vbCrLf & "RETURN: Go back your email draft"

   ''' <summary>
   ''' Offers the same three options as recheck_message; only the opening sentence differs, covering
   ''' the offline case.
   ''' </summary>
   Public Const recheck_offline_message As String = "It looks like you are currently offline and therefore Zenbetra is unable to check your email, please select one of the below options." & vbCrLf & vbCrLf &
   vbCrLf & "CHECK: Try to check again" & vbCrLf &
   vbCrLf & "SEND: Continue sending the email without checking" & vbCrLf &
   vbCrLf & "RETURN: Go back your email draft"

   ''' <summary>
   ''' Recipient field names, followed by the two attendee field names.
   ''' </summary>
   Public Const TO_field As String = "To"
   Public Const CC_field As String = "Cc"
   Public Const BCC_field As String = "Bcc"

   Public Const RequiredAttendees_field As String = "RequiredAttendees"
   Public Const OptionalAttendees_field As String = "OptionalAttendees"

   'folders
   Public Const OUTBOX As String = "Outbox"
   Public Const SENT_ITEMS As String = "Sent Items"

   'email status poller
   Public Const EMAIL_PROPERTY_TS_STATUS As String = "ts-status"
   Public Const EMAIL_STATUS_POLLER_RETRY_DELAY As Integer = 5000 ' 5 seconds
   Public Const EMAIL_RESPONSE_NOT_FOUND As String = "Responding to a non-existant email"
   'defender size
   Public Const DEFENDER_STANDARD_WARNING_HEIGHT As Integer = 270

   Public Const ENTRYID As String = "EntryID"

   ''' <summary>
   ''' Flag values held as ULong so they can be combined with Or into a single unsigned flag set.
   ''' </summary>
   Public Const KEEP_OPEN_READWRITE As ULong = &H2UL
   Public Const FORCE_SAVE As ULong = &H4UL

   'outlook metrics
   Public Const AverageUploadTimeErrorLimit As Integer = 5000
   Public Const SyncTimeErrorLimit As Integer = 10000

   'Metrics settings
   Public Shared ReadOnly MetricsLocalTextFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ApplicationDataAddinFolderName, "Logs", "Debug", "ZenbetraAddinMetrics.txt")

End Class
