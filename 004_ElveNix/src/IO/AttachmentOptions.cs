using Newtonsoft.Json;
using System.ComponentModel;

namespace ElveNix.IO
{
    /// <summary>
    /// Limits for scanning attachments. Missing depths take their DefaultValue; other integer
    /// settings become 0 when missing.
    /// </summary>
    public class AttachmentOptions
    {
        [JsonProperty("compression_depth", DefaultValueHandling = DefaultValueHandling.Populate)]
        [DefaultValue(1)]
        public int CompressionDepth { get; set; }

        [JsonProperty("embedded_depth", DefaultValueHandling = DefaultValueHandling.Populate)]
        [DefaultValue(0)]
        public int EmbeddedDepth { get; set; }

        [JsonProperty("folder_depth", DefaultValueHandling = DefaultValueHandling.Populate)]
        [DefaultValue(10)]
        public int FolderDepth { get; set; }

        [JsonProperty("journal_timeout")]
        public int JournalTimeout { get; set; }

        [JsonProperty("max_file_size")]
        public int MaxFileSize { get; set; }

        /// <summary>
        /// Max number of fingerprints from one file.
        /// </summary>
        [JsonProperty("max_sub_files")]
        public int MaxSubFiles { get; set; }

        [JsonProperty("max_subfile_text_size")]
        public int MaxSubfileTextSize { get; set; }

        [JsonProperty("timeout")]
        public int Timeout { get; set; }
    }
}
