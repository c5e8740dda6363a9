/*
 * Json.NET shape for an attachment in the upload form: its name, extension, word list, encryption
 * flag and size.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace ElveNix.IO
{
    public class ParsedAttachmentForUpload
    {
        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("extension")]
        public string Extension { get; set; }

        [JsonProperty("attachment_words")]
        public List<string> Words { get; set; }

        /// <summary>
        /// Size is a float here, unlike the long byte count on ParsedAttachment.
        /// </summary>
        [JsonProperty("size")]
        public float Size { get; set; }

        [JsonProperty("is_enc")]
        public bool IsEncrypted { get; set; }
    }
}
