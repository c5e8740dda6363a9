using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace ElveNix.IO
{
    /// <summary>
    /// A class representation of metadata base.
    /// </summary>
    public class MetaDataBase : ExtractedDataMetaData
    {
        /// <summary>
        /// Gets or sets the type of MetaDataBase
        /// </summary>
        [JsonProperty("type")]
        [JsonConverter(typeof(StringEnumConverter))]
        public MetaDataBaseType Type { get; set; }
    }
}
