using Newtonsoft.Json;

namespace Zenbetra.API.Model
{
    /// <summary>
    /// The identification every request of the older endpoints carries in its body.
    /// </summary>
    [JsonObject]
    public class LegacyRequestModel : BaseModel
    {
        [JsonProperty("cr_action")]
        public string Action { get; set; }

        [JsonProperty("api_token")]
        public string ApiToken { get; set; }

        [JsonProperty("username")]
        public string Username { get; set; }

        [JsonProperty("machine_name")]
        public string Hostname { get; set; }

        [JsonProperty("version")]
        public string Version { get; set; }
    }
}
