using Newtonsoft.Json;

namespace ElveNix.IO
{
    /// <summary>
    /// An attachment of an email, or a file found inside one, with its raw bytes.
    /// </summary>
    public class Attachment
    {
        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("bytes")]
        public byte[] Bytes { get; set; }
    }
}
