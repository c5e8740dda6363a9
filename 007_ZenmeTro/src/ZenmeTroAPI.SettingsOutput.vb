Imports System.Net.Http
Imports Zenbetra.API.Model.Core.V1.SyncingUploads
Imports Zenbetra.Common.Tracking
Imports Zenbetra.API.Model.Scribe.V1
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Threading
Imports Zenbetra.API.Model.Core.V1
Imports System.ComponentModel
Imports ElveNix.IO

Partial Public Module ZenmeTroAPI
    Partial Class af
        Partial Public Class API_SettingsOutput

            ''' <summary>
            ''' These read-only private fields are filled only by Json.NET through their
            ''' JsonProperty names. They are read only through the derived properties
            ''' DiagnosticsModeEnabled and DiagnosticsDebuggingFlags.
            ''' </summary>
            <JsonProperty("diagnostics_mode_enabled")>
            Private ReadOnly _diagnosticsModeEnabled As Boolean
            <JsonProperty("diagnostics_mode_expiry")>
            Private ReadOnly _diagnosticsModeExpiryDate As DateTime?
            <JsonProperty("diagnostics_debugging_flags")>
            Private ReadOnly _diagnosticsDebuggingFlags As JObject

            <JsonProperty("extractors")>
            Public Property Extractors As List(Of Extractor)
            ''' <summary>
            ''' The time of the first iteration of on the IC safe threshold reached error message 
            ''' </summary>
            ''' <returns></returns>
            <JsonProperty("first_poll_error_report_threshold_sec")>
            Public Property FirstPollErrorReportThresholdInSec() As Integer?
            ''' <summary>
            ''' The enum travels as its member name rather than its number. Renaming an enum member
            ''' changes the accepted value.
            ''' </summary>
            <JsonProperty("force_enable_addin")>
            <JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
            Public Property ForceEnableAddin As SyncedUserCheckin.ForceAddinEnableFlag
            ''' <summary>
            ''' Whether to enable debugger support or not
            ''' </summary>
            ''' <returns></returns>
            <JsonProperty("has_addin_debug_syncing")>
            Public Property HasAddinDebugSyncing As Boolean
            <JsonProperty("has_attachment_content_scanning")>
            Public Property HasAttachmentContentScanning() As Boolean
            <JsonProperty("has_enforcer")>
            Public Property HasEnforcer() As Boolean
            <JsonProperty("has_exchange")>
            Public Property HasExchange() As Boolean
            <JsonProperty("has_finished_initial_syncing")>
            Public Property HasFinishedInitialSyncing() As Boolean
            <JsonProperty("has_guardian")>
            Public Property HasGuardian() As Boolean
            <JsonProperty("has_inbound_check")>
            Public Property HasInboundCheck() As Boolean
            <JsonProperty("has_mta")>
            Public Property HasMTA() As Boolean
            <JsonProperty("has_rb")>
            Public Property HasRuleBuilder() As Boolean
            <JsonProperty("ics_periodic")>
            Public Property IcsPeriodic() As String
            <JsonProperty("ics_send_receive")>
            Public Property IcsSendReceive() As String
            <JsonProperty("ics_startup")>
            Public Property IcsStartup() As String
            <JsonProperty("internal_domains")>
            Public Property InternalDomains() As List(Of String)
            <JsonProperty("is_allowed_to_sync")>
            Public Property IsAllowedToSync() As Boolean
            <JsonProperty("has_defender_ribbon")>
            Public Property IsDefenderRibbonEnabled() As Boolean
            <JsonProperty("is_re_check_enabled")>
            Public Property IsReCheckEnabled() As Boolean
            <JsonProperty("loc_log_level")>
            Public Property LocLogLevel() As Integer
            <JsonProperty("lowercase_regex")>
            Public Property LowercaseRegexMatches() As Boolean
            <JsonProperty("malicious_mailbox")>
            Public Property MailiciousMailboxAlert() As Emails.Status.Compliance
            <JsonProperty("mapitable_method")>
            Public Property MapiTableMethod() As String
            <JsonProperty("maximum_archive_log_files")>
            Public Property MaximumArchiveLogFiles() As Integer
            <JsonProperty("maximum_archive_log_file_size")>
            Public Property MaximumArchiveLogFileSize() As Long
            <JsonProperty("min_offline_period")>
            Public Property MinOfflinePeriod() As Integer
            ''' <summary>
            ''' This is not nullable, so a missing onboarding_start_date leaves DateTime.MinValue.
            ''' </summary>
            <JsonProperty("onboarding_start_date")>
            Public Property OnboardingStartDate() As DateTime
            <JsonProperty("pagination_size")>
            Public Property PaginationSize() As Integer
            <JsonProperty("re_check_timeout")>
            Public Property ReCheckTimeout() As Integer
            <JsonProperty("regex_hash")>
            Public Property RegexHash() As Dictionary(Of String, API_Regex_filters)
            <JsonProperty("rem_log_check_thresh")>
            Public Property RemLogCheckThresh() As Integer
            <JsonProperty("rem_log_level")>
            Public Property RemLogLevel() As Integer
            ''' <summary>
            ''' As with force_enable_addin, the delete method travels as the enum member name.
            ''' </summary>
            <JsonProperty("ribbon_item_delete_method")>
            <JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
            Public Property RibbonItemDeleteMethod As Emails.Status.DeleteMethod
            ''' <summary>
            ''' The Sashimi service the foundation's html_tag and sashimi extractors call, under the
            ''' key SyncData reads it by.
            ''' </summary>
            <JsonProperty("SashimiHost")>
            Public Property SashimiHost() As String
            <JsonProperty("search_days")>
            Public Property SearchDays() As Integer
            <JsonProperty("search_interval")>
            Public Property SearchInterval() As Integer
            <JsonProperty("send_all_autocomp")>
            Public Property SendAllAutoComplete() As Boolean
            <JsonProperty("skip_poller_for_uploads")>
            Public Property SkipPollerForUploads() As Boolean
            <JsonProperty("stats_log_interval")>
            Public Property StatisticsLogInterval() As Integer
            <JsonProperty("status_poller_threshold_base_size")>
            Public Property StatusPollerThresholdBaseSize() As Integer
            <JsonProperty("status_poller_threshold_ratio")>
            Public Property StatusPollerThresholdRatio() As Integer
            <JsonProperty("status_poll_interval")>
            Public Property StatusPollInterval() As Integer
            <JsonProperty("status_poll_item_lifetime")>
            Public Property StatusPollItemLifetime() As Integer
            <JsonProperty("support_address")>
            Public Property SupportAddresses() As List(Of String)
            <JsonProperty("synccode")>
            Public Property SyncCode() As Integer
            <JsonProperty("sync_count")>
            Public Property SyncCount() As Integer

            ''' <summary>
            ''' Oldest date that is affected by various addin syncing mechanisms
            ''' Allows data to store items into turtle, but prevents uploading old data
            ''' </summary>
            ''' <returns></returns>
            <JsonIgnore>
            Public Property SyncCuttOffDate() As DateTime
                Get
                    ' A DateTime that was never set equals DateTime.MinValue, which compares equal
                    ' to Nothing. In that case the cutoff falls back to one year before now in
                    ' UTC.
                    If _syncCuttOffDate = Nothing Then
                        ' The fallback is stored, so it stays fixed at the moment of the first
                        ' read and does not move forward on later reads.
                        _syncCuttOffDate = DateTime.UtcNow.AddYears(-1)
                    End If
                    Return _syncCuttOffDate
                End Get
                Set(value As DateTime)
                    'We're only using the cutoff date to set a lower limit on syncing... But we add the lower limit here
                    'to bake the idea into the setter. We only want the setter to enforce the bound that's the newest 
                    'permitted date, and not the oldest permitted date
                    ' In this case, GetOldestSyncDate should return the older of these two dates
                    Dim _latestSyncCutoffAllowed = DateTime.UtcNow.AddYears(-1)
                    ' Keeps the older of the two dates, so the cutoff can never be newer than one
                    ' year before now. For example, a value three months ago is stored as one year
                    ' ago, while a value two years ago is kept. New DateTime(ticks) has Kind
                    ' Unspecified, so the Kind of the given value is not kept.
                    _syncCuttOffDate = New DateTime(Math.Min(value.Ticks, _latestSyncCutoffAllowed.Ticks))
                End Set
            End Property
            ''' <summary>
            ''' Json.NET writes this private property directly and skips the public setter, so a
            ''' sync_cutoff_date from the service is kept as sent, even if it is newer than one year
            ''' ago.
            ''' </summary>
            <JsonProperty("sync_cutoff_date")>
            Private Property _syncCuttOffDate As DateTime

            <JsonProperty("sync_only_inbox_and_sent")>
            Public Property SyncOnlyInboxAndSent() As Boolean
            ''' <summary>
            ''' Time interval between two syncing events
            ''' </summary>
            ''' <returns></returns>
            <JsonProperty("sync_period")>
            Public Property SyncPeriod() As Integer
            <JsonProperty("sync_redirect_folders")>
            Public Property SyncRedirectFolders() As Boolean
            <JsonProperty("use_new_upload_queuing")>
            Public Property UseNewUploadQueuing() As Boolean
            <JsonProperty("warning_icon")>
            Public Property WarningIcon() As String
            <JsonProperty("foundation_check_enabled")>
            Public Property FoundationCheckEnabled As Boolean
            <JsonProperty("has_attachment_content_scanning_ui")>
            Public Property HasAttachmentContentScanningUI As Boolean
            ''' <summary>
            ''' The minimum uptime (in ms) of the proccesing progress UI
            ''' </summary>
            ''' <returns></returns>
            <JsonProperty("addin_progress_ui_minimum_uptime_ms")>
            Public Property ProgressUIMinimumUptime As Integer?
            ''' <summary>
            ''' The activation delay time (in ms) for the processing progress UI
            ''' </summary>
            ''' <returns></returns>
            <JsonProperty("addin_progress_ui_activation_delay_ms")>
            Public Property ProgressUIActivationDelay As Integer?
            Public ReadOnly Property DiagnosticsDebuggingFlags() As String
                Get
                    Try
                        ' When diagnostics_debugging_flags is absent, the field is Nothing and
                        ' ToString throws. The Catch turns that into an empty string. Otherwise
                        ' the result is the JSON text of the object.
                        Return _diagnosticsDebuggingFlags.ToString
                    Catch
                        Return String.Empty
                    End Try
                End Get
            End Property
            Public ReadOnly Property DiagnosticsModeEnabled() As String
                Get
                    ' Comparing with a Nullable DateTime gives Nothing when the expiry is missing.
                    ' The expiry is compared against UtcNow, and DateTime comparison ignores Kind.
                    Dim _isExpired As Boolean? = DateTime.UtcNow > _diagnosticsModeExpiryDate
                    ' A missing expiry counts as expired, so diagnostics mode is only reported as
                    ' on while an expiry date is set and still in the future.
                    If _diagnosticsModeExpiryDate Is Nothing Then _isExpired = True
                    ' CStr returns the text "True" or "False", so callers get a string rather than
                    ' a Boolean.
                    Return CStr(If(_isExpired, False, _diagnosticsModeEnabled))
                End Get
            End Property
            ''' <summary>
            ''' This is the right aligned icon from address when plugin is in user PC's language. It will hold the string
            ''' that will be placed in the label text.
            ''' </summary>
            ''' <returns></returns>
            <JsonProperty("right_aligned_warning_icon")>
            Public Property RightAlignedWarningIcon() As String
        End Class
        ''' <summary>
        ''' Without JsonProperty, this field maps to a JSON key named SupportAddresses, unlike
        ''' support_address in API_SettingsOutput.
        ''' </summary>
        Public Class SupportEmailRecipients
            Public SupportAddresses As List(Of String)
        End Class
        ''' <summary>
        ''' Depth settings use DefaultValueHandling.Populate, so a key missing from the JSON takes
        ''' the DefaultValue. For example, with no folder_depth the value is 10. Integer settings
        ''' without it, such as max_file_size or timeout, become 0 when missing.
        ''' </summary>
        Public Class AttachmentOptions

            ''' <summary>
            ''' Default at 1
            ''' </summary>
            ''' <returns></returns>
            <JsonProperty("compression_depth", DefaultValueHandling:=DefaultValueHandling.Populate)>
            <DefaultValue(1)>
            Public Property CompressionDepth As Integer
            ''' <summary>
            ''' Defaults at 0
            ''' </summary>
            ''' <returns></returns>
            <JsonProperty("embedded_depth", DefaultValueHandling:=DefaultValueHandling.Populate)>
            <DefaultValue(0)>
            Public Property EmbeddedDepth As Integer
            ''' <summary>
            ''' Defaults at 10
            ''' </summary>
            ''' <returns></returns>
            <JsonProperty("folder_depth", DefaultValueHandling:=DefaultValueHandling.Populate)>
            <DefaultValue(10)>
            Public Property FolderDepth As Integer

            ''' <summary>
            ''' Very quick operations, but this can stop LibScanner in its tracks if using it on the client
            ''' </summary>
            ''' <returns></returns>
            <JsonProperty("journal_timeout")>
            Public Property JournalTimeout As Integer


            <JsonProperty("max_file_size")>
            Public Property MaxFileSize As Integer

            ''' <summary>
            ''' Max number of fingerprints from one file.
            ''' </summary>
            ''' <returns></returns>
            <JsonProperty("max_sub_files")>
            Public Property MaxSubFiles As Integer
            ''' <summary>
            ''' Max text size per file fingerprint, intersection of all other limits
            ''' </summary>
            ''' <returns></returns>
            <JsonProperty("max_subfile_text_size")>
            Public Property MaxSubfileTextSize As Integer
            ''' <summary>
            ''' The maximum time to attempt to journal a thumbprint of a file
            ''' </summary>
            ''' <returns></returns>
            <JsonProperty("timeout")>
            Public Property Timeout As Integer

        End Class
        ''' <summary>
        ''' There is no JsonProperty here, so the JSON keys are the field names themselves. Renaming
        ''' a field changes the expected key.
        ''' </summary>
        Public Class API_check_timings
            Public queuing As Double
            Public middleware As Double
            Public rulebuilder As Double
            Public ai As Double

            Public request_id As String
        End Class
        ''' <summary>
        ''' Fields are matched to the service response by name, so these names must stay the same as
        ''' the JSON keys.
        ''' </summary>
        Public Class API_LastSyncDateOutput
            Public synccode As Integer
            Public timestamp As DateTime
            Public message_id As String
            Public sync_cache As String
            Public force_resync As Boolean
        End Class


        Partial Public Class emailData
            Public recip_count As Integer
            Public timestamp As DateTime
            Public message_id As String
            Public reply_to As String
            Public num_attachments As Integer
            Public subject As String
            Public folder As String
            Public recall As DateTime
            'A dictionary containing the matched data for all regexes by adder
            Public ignore As Boolean 'ignore the email
            Public TS_tracking_ID As String
            ''' <summary>
            ''' This field is serialized as email_id, while most other fields in this class use
            ''' their own names as keys.
            ''' </summary>
            <JsonProperty("email_id")>
            Public ts_email_id As String
            ''' <summary>
            ''' This value is sent under the key plain_text_body_length, not its property name.
            ''' </summary>
            <JsonProperty("plain_text_body_length")>
            Public BodyCharCount As Integer
        End Class
    End Class

End Module
