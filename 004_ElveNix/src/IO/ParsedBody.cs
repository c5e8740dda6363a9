/*
 * Json.NET shape for one parsed email body: an id, the data extracted from the body and its word
 * count.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace ElveNix.IO
{
    public class ParsedBody
    {
        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("extracted_data")]
        public List<ExtractedDataBase> ExtractedData { get; set; }

        [JsonProperty("num_words")]
        public int NumWords { get; set; }
    }
}
