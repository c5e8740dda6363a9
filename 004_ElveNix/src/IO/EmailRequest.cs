using Newtonsoft.Json;

namespace ElveNix.IO
{
    /// <summary>
    /// Request to parse a single email.
    /// </summary>
    public class EmailRequest : FoundationRequest
    {
        /// <summary>
        /// The email to parse.
        /// </summary>
        [JsonProperty("email")]
        public Email Email { get; set; }
    }
}
