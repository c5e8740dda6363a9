using System.Runtime.Serialization;

namespace Zenbetra.API.Model.Scribe.V1.Emails.Status {
    /// <summary>
    /// The serialized text of a member is its EnumMember value, in snake_case (the member name
    /// where it has none). Reordering members changes the integer value.
    /// </summary>
    public enum EmailStatusType {
        [EnumMember(Value = "processed")] CheckComplete,
        [EnumMember(Value = "pending")] Checking,
        failed,
        [EnumMember(Value = "not_found")] NotFound,
        [EnumMember(Value = "resolved")] Resolved,
        [EnumMember(Value = "ignore")] Ignored
    }

    public enum PollerType { fast_poller, slow_poller, old_poller}

    public enum HttpMethodType { GET, POST, PUT, DELETE }

    public enum TriggerActionType {
        warn,
        [EnumMember(Value = "block")] BlockAll,
        [EnumMember(Value = "send_compliance_alert")] ShowTriggeredAutoForwardBanner,
        [EnumMember(Value = "show_warning_panel")] WarningPane,
        [EnumMember(Value = "delete_email")] SoftDeleteProhibitedMessage,
        call_api,
        [EnumMember(Value = "block_all_external")] BlockAllExternal,
        [EnumMember(Value = "display_toast")] DisplayToast,
        [EnumMember(Value = "label_alert")] LabelAlert,
        [EnumMember(Value = "report_phishing")] ReportPhishing,
        [EnumMember(Value = "undefined")] Undefined
    }

    /// <summary>
    /// HardDeleteEmails ("trash") moves the item to Deleted Items; SoftDelete ("delete") soft-deletes it.
    /// </summary>
    public enum DeleteMethod {
        [EnumMember(Value = "delete")] SoftDelete,
        [EnumMember(Value = "trash")] HardDeleteEmails
    }
}
