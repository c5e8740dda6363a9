using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System.Collections.Generic;

namespace ElveNix.IO
{
    /// <summary>
    /// A class representation of an excel object.
    /// </summary>
    public class ExcelObject
    {
        /// <summary>
        /// Gets or sets the location enum type of the excel object.
        /// </summary>
        [JsonProperty("location")]
        [JsonConverter(typeof(StringEnumConverter))]
        public ExcelLocation Location { get; set; }
    }

    /// <summary>
    /// A class representation of the results of metadata extractor.
    /// </summary>
    public class MetaDataHiddenExcel : MetaDataBase
    {
        /// <summary>
        /// List of excel objects that are hidden
        /// </summary>
        [JsonProperty("excel_objects")]
        public List<ExcelObject> ExcelObjects { get; set; }
    }
}
