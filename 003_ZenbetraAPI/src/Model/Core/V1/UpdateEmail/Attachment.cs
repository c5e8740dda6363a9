using System.Collections.Generic;
using Newtonsoft.Json;

namespace Zenbetra.API.Model.Core.V1.UpdateEmail
{
    /// <summary>
    /// An attachment of an uploaded email; the same keys as the add-in's attachment.
    /// </summary>
    public class Attachment
    {
        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("extension")]
        public string Extension { get; set; }

        [JsonProperty("attachment_words")]
        public List<string> AttachmentWords { get; set; }

        [JsonProperty("size")]
        public float Size { get; set; }

        [JsonProperty("is_enc")]
        public bool IsEncrypted { get; set; }

        [JsonProperty("id")]
        public string Id { get; set; }
    }
}
