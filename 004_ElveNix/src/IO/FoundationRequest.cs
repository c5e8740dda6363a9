using Newtonsoft.Json;

namespace ElveNix.IO
{
    /// <summary>
    /// Base for every request type here, so tenant_id, sync_data and gateway_options can appear in
    /// each request body.
    /// </summary>
    public class FoundationRequest
    {
        /// <summary>
        /// Id of current Tenant
        /// </summary>
        [JsonProperty("tenant_id")]
        public string TenantId { get; set; }

        /// <summary>
        /// Gets or sets the sync data.
        /// </summary>
        [JsonProperty("sync_data")]
        public SyncData SyncData { get; set; }

        /// <summary>
        /// Gets or sets the gateway options.
        /// </summary>
        [JsonProperty("gateway_options")]
        public GatewayOptions GatewayOptions { get; set; }
    }
}
