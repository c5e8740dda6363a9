/*
 * Json.NET shape holding an id, a hash string and a version string for an email.
 */
using Newtonsoft.Json;
using System;

namespace ElveNix.IO
{
    public class ParsedEmailHash
    {
        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("hash")]
        public string Hash { get; set; }

        [JsonProperty("version")]
        public string Version { get; set; }
    }
}
