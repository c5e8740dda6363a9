using Newtonsoft.Json;

namespace ElveNix.IO
{
    /// <summary>
    /// A keyword found by a keyword extractor, and where.
    /// </summary>
    public class ExtractedDataKeyword
    {
        [JsonProperty("keyword")]
        public string Keyword { get; set; }

        [JsonProperty("is_substring")]
        public bool IsSubstring { get; set; }

        [JsonProperty("location")]
        public string Location { get; set; }
    }
}
