using Newtonsoft.Json.Converters;
using Newtonsoft.Json;


namespace ElveNix.IO
{
    /// <summary>
    /// A class representation of GatewayOptions.
    /// </summary>
    public class GatewayOptions
    {
        /// <summary>
        /// Gets or sets the mode of the gateway.
        /// </summary>
        [JsonProperty("mode")]
        [JsonConverter(typeof(StringEnumConverter))]
        public ModeType Mode { get; set; }
    }
}
