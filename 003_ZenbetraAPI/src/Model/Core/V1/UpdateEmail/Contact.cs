using Newtonsoft.Json;

namespace Zenbetra.API.Model.Core.V1.UpdateEmail
{
    /// <summary>
    /// A recipient or sender of an uploaded email; the same keys as the add-in's contact.
    /// </summary>
    public class Contact
    {
        [JsonProperty("address")]
        public string Address { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("email_name")]
        public string EmailName { get; set; }

        [JsonProperty("email_domain")]
        public string EmailDomain { get; set; }

        [JsonProperty("recipient_type")]
        public int RecipientType { get; set; }
    }
}
