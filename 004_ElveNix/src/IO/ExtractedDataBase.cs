using Newtonsoft.Json;

namespace ElveNix.IO
{
    /// <summary>
    /// A class representation of base data extracted by an extractor, model, or script during the data pull phase.
    /// </summary>
    public class ExtractedDataBase
    {
        /// <summary>
        /// Id of the extractor, model, or script that created this data.
        /// </summary>
        [JsonProperty("extractor_id")]
        public string ExtractorId { get; set; }
    }
}
