using Newtonsoft.Json;

namespace ElveNix.IO
{
    /// <summary>
    /// Response for a single parsed upload email.
    /// </summary>
    public class EmailForUploadResponse
    {
        /// <summary>
        /// Id of the email.
        /// </summary>
        [JsonProperty("id")]
        public string Id { get; set; }

        /// <summary>
        /// The parsed upload email.
        /// </summary>
        [JsonProperty("upload")]
        public ParsedLegacyEmailForUpload ParsedEmailForUpload { get; set; }
    }
}
