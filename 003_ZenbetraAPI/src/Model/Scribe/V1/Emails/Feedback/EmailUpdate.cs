using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace Zenbetra.API.Model.Scribe.V1.Emails.Feedback
{
    /// <summary>
    /// What the user did with one email. Feedback is sent as its name, e.g. "deleted".
    /// </summary>
    public class EmailUpdate
    {
        [JsonProperty("address")]
        public string Address { get; set; }

        [JsonProperty("email_id")]
        public string EmailId { get; set; }

        [JsonProperty("feedback")]
        [JsonConverter(typeof(StringEnumConverter))]
        public EmailUpdateType Feedback { get; set; }
    }
}
