/*
 * Configuration read from JSON: extractors, attachment options, a regex case flag and a
 * SashimiHost value. Two flags are derived by scanning the extractors' scopes.
 */
using Newtonsoft.Json;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

namespace ElveNix.IO
{
    public class SyncData
    {
        [JsonProperty("extractors")]
        public List<Extractor> Extractors { get; set; }

        [JsonProperty("attachment_options")]
        public AttachmentOptions Options { get; set; }

        /// <summary>
        /// DefaultValue(true) takes effect only when the serializer's DefaultValueHandling uses it;
        /// otherwise both a missing field and a new SyncData leave this false.
        /// </summary>
        [JsonProperty("lowercase_regex")]
        [DefaultValue(true)]
        public bool LowercaseRegex { get; set; }

        /// <summary>
        /// This has no JsonProperty, so Json.NET maps it under its own property name.
        /// </summary>
        public string SashimiHost { get; set; }

        /// <summary>
        /// Useful flag to check if unpacking of attachments is necessary
        /// </summary>
        public bool HasAttachmentScanning
        {
            get
            {
                // Null Extractors gives false. Each extractor's Scopes must be non-null, because
                // Any on a null sequence throws.
                if (Extractors != null)
                {
                    return Extractors.Any(e =>
                    e.Scopes.Any(s => s.Location == LocationType.attachment_content));
                }
                return false;
            }
        }

        public bool HasSubjectParsing
        {
            get
            {
                if (Extractors != null)
                {
                    return Extractors.Any(e =>
                    e.Scopes.Any(s => s.Location == LocationType.subject));
                }
                return false;
            }
        }
    }
}
