using Newtonsoft.Json;

namespace ElveNix.IO
{
    /// <summary>
    /// One distinct output of a regex chain and how often it occurred.
    /// </summary>
    public class RegexMatch
    {
        [JsonProperty("match")]
        public string Match { get; set; }

        [JsonProperty("count")]
        public int Count { get; set; }

        [JsonProperty("location")]
        public string Location { get; set; }
    }
}
