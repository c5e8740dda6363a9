using Newtonsoft.Json;
using System.Collections.Generic;

namespace ElveNix.IO
{
    /// <summary>
    /// A class representation of the custom property of a mapi message.
    /// </summary>
    public class CustomProperty : Property
    {
    }

    /// <summary>
    /// MetaDataCustomPropertySet represent the extracted result of an metadata custom properties as well as their values
    /// </summary>
    public class MetaDataCustomPropertySet : MetaDataBase
    {
        /// <summary>
        /// Gets or sets the location
        /// </summary>
        [JsonProperty("location")]
        public string Location { get; set; }

        /// <summary>
        /// Gets or sets the custom properties.
        /// </summary>
        [JsonProperty("custom_properties")]
        public List<CustomProperty> CustomProperties { get; set; }
    }
}
