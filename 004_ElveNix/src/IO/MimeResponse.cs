using Newtonsoft.Json;

namespace ElveNix.IO
{
    /// <summary>
    /// A class representation of a mime response.
    /// </summary>
    public class MimeResponse
    {
        /// <summary>
        /// Gets or sets the ID of a mime.
        /// </summary>
        [JsonProperty("id")]
        public string Id { get; set; }

        /// <summary>
        /// The parsed email.
        /// </summary>
        [JsonProperty("mime")]
        public ParsedEmail ParsedMime { get; set; }
    }
}
