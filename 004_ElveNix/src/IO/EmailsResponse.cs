using Newtonsoft.Json;
using System.Collections.Generic;

namespace ElveNix.IO
{
    /// <summary>
    /// Response containing a list of parsed emails.
    /// </summary>
    public class EmailsResponse
    {
        /// <summary>
        /// Id of the emails.
        /// </summary>
        [JsonProperty("id")]
        public string Id { get; set; }

        /// <summary>
        /// The parsed emails.
        /// </summary>
        [JsonProperty("emails")]
        public IEnumerable<ParsedEmail> Emails { get; set; }
    }
}
