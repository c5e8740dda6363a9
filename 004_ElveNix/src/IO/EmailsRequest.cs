using Newtonsoft.Json;
using System.Collections.Generic;

namespace ElveNix.IO
{
    /// <summary>
    /// Request to parse multiple emails.
    /// </summary>
    public class EmailsRequest : FoundationRequest
    {
        /// <summary>
        /// The emails to parse.
        /// </summary>
        [JsonProperty("emails")]
        public IEnumerable<Email> Emails { get; set; }
    }
}
