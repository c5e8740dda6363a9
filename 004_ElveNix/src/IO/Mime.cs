using Newtonsoft.Json;

namespace ElveNix.IO
{
    /// <summary>
    /// A class representation of MIME.
    /// </summary>
    public class Mime
    {
        /// <summary>
        /// Gets or sets the ID of a mime.
        /// </summary>
        [JsonProperty("id")]
        public string Id { get; set; }

        /// <summary>
        /// Gets or sets the MIME text.
        /// </summary>
        [JsonProperty("mime_text")]
        public string MimeText { get; set; }
    }
}
