using Newtonsoft.Json;
using System.Collections.Generic;

namespace ElveNix.IO
{
    /// <summary>
    /// A class representation of the mapi property of a mapi message.
    /// </summary>
    public class MapiProperty : Property
    {
    }

    /// <summary>
    /// A class representation of the results of a mapi property extractor.
    /// </summary>
    public class ExtractedDataMapiPropertySet : ExtractedDataBase
    {
        /// <summary>
        /// Results of a mapi property extractor, serialized under "properties", one list per
        /// extractor id.
        /// </summary>
        [JsonProperty("properties")]
        public List<MapiProperty> Properties { get; set; }
    }
}
