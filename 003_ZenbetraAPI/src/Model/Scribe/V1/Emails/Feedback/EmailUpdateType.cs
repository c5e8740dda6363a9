using System.Runtime.Serialization;

namespace Zenbetra.API.Model.Scribe.V1.Emails.Feedback {
    /// <summary>
    /// The serialized text of a member is its EnumMember value, lower case (the member name where
    /// it has none).
    /// </summary>
    public enum EmailUpdateType {
        phishing,
        [EnumMember(Value = "deleted")] Deleted,
        [EnumMember(Value = "expanded")] ExpandPanel
    }
}
