/*
 * Json.NET shape for a parsed subject line: an id and the data extracted from it.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace ElveNix.IO
{
    public class ParsedSubject
    {
        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("extracted_data")]
        public List<ExtractedDataBase> ExtractedData { get; set; }
    }
}
