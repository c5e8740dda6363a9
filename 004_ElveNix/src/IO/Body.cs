using Newtonsoft.Json;

namespace ElveNix.IO
{
    /// <summary>
    /// Raw body text of one kind; ParsedBody refers to it through the same Id.
    /// </summary>
    public class Body
    {
        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("body_text")]
        public string BodyText { get; set; }

        [JsonProperty("body_type")]
        public BodyType BodyType { get; set; }
    }
}
