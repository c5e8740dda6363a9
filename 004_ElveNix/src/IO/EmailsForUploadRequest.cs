using Newtonsoft.Json;
using System.Collections.Generic;

namespace ElveNix.IO
{
    /// <summary>
    /// Request to parse multiple emails for upload.
    /// </summary>
    public class EmailsForUploadRequest : FoundationRequest
    {
        /// <summary>
        /// Id of the emails.
        /// </summary>
        [JsonProperty("id")]
        public string Id { get; set; }

        /// <summary>
        /// The emails to parse.
        /// </summary>
        [JsonProperty("emails")]
        public IEnumerable<LegacyEmailForUpload> EmailsForUpload { get; set; }
    }
}
