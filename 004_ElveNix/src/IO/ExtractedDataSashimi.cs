using Newtonsoft.Json;
using System.Collections.Generic;

namespace ElveNix.IO
{
    /// <summary>
    /// A class representation of results extracted by a Sashimi (+script) extractor during the data pull phase.
    /// </summary>
    public class ExtractedDataSashimi : ExtractedDataBase
    {
        /// <summary>
        /// Gets or sets a list of Sashimi +script tags.
        /// </summary>
        [JsonProperty("features")]
        public List<Feature> Features { get; set; }
    }
}
