/*
 * Json.NET shape pairing an id with raw subject text.
 */
using Newtonsoft.Json;

namespace ElveNix.IO
{
    public class Subject
    {
        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("subject_text")]
        public string SubjectText { get; set; }
    }
}
