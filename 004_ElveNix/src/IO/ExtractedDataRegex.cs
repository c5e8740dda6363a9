using Newtonsoft.Json;
using System.Collections.Generic;

namespace ElveNix.IO
{
    /// <summary>
    /// A class representation of regex extracted by an extractor during the data pull phase.
    /// </summary>
    public class ExtractedDataRegex : ExtractedDataBase
    {
        /// <summary>
        /// Gets or sets the regex matches.
        /// </summary>
        [JsonProperty("matches")]
        public List<RegexMatch> Matches { get; set; }
    }
}
