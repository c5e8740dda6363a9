/*
 * Json.NET data shape for one parsed attachment: its identity, name, byte size, encryption flag,
 * two extension strings, metadata, extracted data and a foundation code. Children holds nested
 * ParsedAttachment objects of the same shape, so an attachment serializes as a tree.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace ElveNix.IO
{
    public class ParsedAttachment
    {
        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("size_bytes")]
        public long SizeInBytes { get; set; }

        [JsonProperty("is_enc")]
        public bool IsEncrypted { get; set; }

        [JsonProperty("suggested_extension")]
        public string SuggestedExtension { get; set; }

        [JsonProperty("identified_extension")]
        public string IdentifiedExtension { get; set; }

        [JsonProperty("metadata")]
        public List<MetaData> MetaData { get; set; }

        [JsonProperty("extracted_data")]
        public List<ExtractedDataBase> ExtractedData { get; set; }
        [JsonProperty("children")]
        public List<ParsedAttachment> Children { get; set; }

        /// <summary>
        /// StringEnumConverter writes the enum member's name instead of its number, so
        /// FoundationCode.empty_archive appears as "empty_archive" and is read back from that name.
        /// </summary>
        [JsonProperty("foundation_code")]
        [JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
        public FoundationCode FoundationCode { get; set; }

    }
}
