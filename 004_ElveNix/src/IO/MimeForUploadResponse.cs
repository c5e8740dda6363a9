using Newtonsoft.Json;

namespace ElveNix.IO
{
    /// <summary>
    /// A class representation of a parsed mime for upload.
    /// </summary>
    public class MimeForUploadResponse
    {
        /// <summary>
        /// Gets or sets the ID of a mime.
        /// </summary>
        [JsonProperty("id")]
        public string Id { get; set; }

        /// <summary>
        /// The parsed email.
        /// </summary>
        [JsonProperty("upload")]
        public ParsedLegacyEmailForUpload ParsedMime { get; set; }
    }
}
