using Newtonsoft.Json;
using System.Collections.Generic;

namespace ElveNix.IO
{
    /// <summary>
    /// Response containing a list of parsed upload emails.
    /// </summary>
    public class EmailsForUploadResponse
    {
        /// <summary>
        /// Id of the emails.
        /// </summary>
        [JsonProperty("id")]
        public string Id { get; set; }

        /// <summary>
        /// The parsed upload emails.
        /// </summary>
        [JsonProperty("uploads")]
        public IEnumerable<ParsedLegacyEmailForUpload> ParsedEmailsForUpload { get; set; }
    }
}
