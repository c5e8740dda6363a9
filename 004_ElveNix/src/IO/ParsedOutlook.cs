/*
 * Json.NET shape holding only a list of extracted data.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace ElveNix.IO
{
    public class ParsedOutlook
    {
        [JsonProperty("extracted_data")]
        public List<ExtractedDataBase> ExtractedData { get; set; }
    }
}
