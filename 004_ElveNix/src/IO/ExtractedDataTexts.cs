using Newtonsoft.Json;
using System.Collections.Generic;

namespace ElveNix.IO
{
    /// <summary>
    /// A class representation of texts extracted by an extractor during the data pull phase.
    /// </summary>
    public class ExtractedDataTexts : ExtractedDataBase
    {
        /// <summary>
        /// Gets or sets the texts.
        /// </summary>
        [JsonProperty("keywords")]
        public List<ExtractedDataText> Texts { get; set; }
    }
}
