using Newtonsoft.Json;

namespace ElveNix.IO
{
    /// <summary>
    /// One feature of an email as returned by the Sashimi service.
    /// </summary>
    public class Feature
    {
        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("value")]
        public string Value { get; set; }
    }
}
