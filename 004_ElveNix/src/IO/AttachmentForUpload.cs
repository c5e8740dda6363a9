using Newtonsoft.Json;

namespace ElveNix.IO
{
    /// <summary>
    /// An attachment of an email to be uploaded: its name and size in bytes, without content.
    /// </summary>
    public class AttachmentForUpload
    {
        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("size")]
        public long Size { get; set; }
    }
}
