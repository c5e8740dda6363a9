using Newtonsoft.Json;

namespace ElveNix.IO
{
    /// <summary>
    /// Request to parse a single email for upload.
    /// </summary>
    public class EmailForUploadRequest : FoundationRequest
    {
        /// <summary>
        /// Id of the email.
        /// </summary>
        [JsonProperty("id")]
        public string Id { get; set; }

        /// <summary>
        /// The email to parse.
        /// </summary>
        [JsonProperty("email")]
        public LegacyEmailForUpload EmailForUpload { get; set; }
    }
}
