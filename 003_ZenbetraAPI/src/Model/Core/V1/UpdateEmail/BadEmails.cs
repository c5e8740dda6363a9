using Newtonsoft.Json;

namespace Zenbetra.API.Model.Core.V1.UpdateEmail
{
    /// <summary>
    /// Counts of the emails left out of an upload, by reason; the same keys as the add-in's
    /// badEmails.
    /// </summary>
    public class BadEmails
    {
        [JsonProperty("no_r")]
        public int NoRecipientCount { get; set; }

        [JsonProperty("no_s")]
        public int NoSenderCount { get; set; }

        [JsonProperty("no_t")]
        public int DraftEmailCount { get; set; }

        [JsonProperty("bad_sub")]
        public int BadSubjectCount { get; set; }

        [JsonProperty("bad_s")]
        public int BadSenderCount { get; set; }
    }
}
