using Newtonsoft.Json;
using System.Collections.Generic;

namespace ElveNix.IO
{
    /// <summary>
    /// A keyword found by a text extractor, with the word positions it was found at.
    /// </summary>
    public class ExtractedDataText
    {
        [JsonProperty("keyword")]
        public string Keyword { get; set; }

        [JsonProperty("location")]
        public string Location { get; set; }

        [JsonProperty("positions")]
        public List<int> Positions { get; set; }
    }
}
