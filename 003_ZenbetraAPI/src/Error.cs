using Newtonsoft.Json;

namespace Zenbetra.API
{
    /// <summary>
    /// The body of an error answer of the service, e.g. {"code":"EMAIL_NOT_FOUND","message":"..."}.
    /// </summary>
    public class Error
    {
        [JsonProperty("code")]
        public string Code { get; set; }

        [JsonProperty("message")]
        public string Message { get; set; }
    }
}
