namespace Zenbetra.API.Model.Scribe.V1.Emails.Status {
    /// <summary>
    /// Members are named in snake_case. Renaming or reordering them changes the serialized name or
    /// the integer value.
    /// </summary>
    public enum EmailStatusType { processed, pending, failed, not_found, resolved, ignore }

    public enum PollerType { fast_poller, slow_poller, old_poller}

    public enum HttpMethodType { GET, POST, PUT, DELETE }

    public enum TriggerActionType { warn, block, send_compliance_alert, show_warning_panel, delete_email, call_api }

    public enum DeleteMethod { delete, trash }
}
