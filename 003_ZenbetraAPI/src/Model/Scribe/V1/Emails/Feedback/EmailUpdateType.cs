namespace Zenbetra.API.Model.Scribe.V1.Emails.Feedback {
    /// <summary>
    /// Member names are lower case, and renaming one changes its text wherever it is serialized by
    /// name.
    /// </summary>
    public enum EmailUpdateType { phishing, deleted, expanded }
}
