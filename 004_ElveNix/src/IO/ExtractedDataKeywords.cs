using Newtonsoft.Json;
using System.Collections.Generic;

namespace ElveNix.IO
{
    /// <summary>
    /// A class representation of keywords extracted by an extractor during the data pull phase.
    /// </summary>
    public class ExtractedDataKeywords : ExtractedDataBase
    {
        /// <summary>
        /// Gets or sets the keyword.
        /// </summary>
        [JsonProperty("keywords")]
        public List<ExtractedDataKeyword> Keywords { get; set; }
    }
}
