using Newtonsoft.Json;

namespace ElveNix.IO
{
    /// <summary>
    /// Response for a single parsed email.
    /// </summary>
    public class EmailResponse
    {
        /// <summary>
        /// Id of the email.
        /// </summary>
        [JsonProperty("id")]
        public string Id { get; set; }

        /// <summary>
        /// The parsed email.
        /// </summary>
        [JsonProperty("email")]
        public ParsedEmail Email { get; set; }
    }
}
