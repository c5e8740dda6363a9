using Newtonsoft.Json;

namespace ElveNix.IO
{
    /// <summary>
    /// A named property value of a message or document.
    /// </summary>
    public class Property
    {
        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("value")]
        public string Value { get; set; }
    }
}
