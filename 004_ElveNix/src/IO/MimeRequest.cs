using Newtonsoft.Json;

namespace ElveNix.IO
{
    /// <summary>
    /// A class representation of a mime request.
    /// </summary>
    public class MimeRequest : FoundationRequest
    {
        /// <summary>
        /// Gets or sets the mime.
        /// </summary>
        [JsonProperty("mime")]
        public Mime Mime { get; set; }
    }
}
