using Newtonsoft.Json;

namespace ElveNix.IO
{
    /// <summary>
    /// One named value found about an attachment, such as its hash.
    /// </summary>
    public class MetaData
    {
        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("value_type")]
        public string ValueType { get; set; }

        [JsonProperty("value")]
        public string Value { get; set; }
    }
}
