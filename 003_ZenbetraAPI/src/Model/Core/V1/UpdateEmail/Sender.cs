/*
 * Extends Contact with from, reply, sender and send-on-behalf-of values. The three properties
 * whose names end in HeaderValue map to keys ending in _address.
 */
using Newtonsoft.Json;

namespace Zenbetra.API.Model.Core.V1.UpdateEmail
{
    public class Sender : Contact
    {
        [JsonProperty("from_address")]
        public string FromHeaderValue { get; set; }

        [JsonProperty("reply_address")]
        public string ReplyHeaderValue { get; set; }

        [JsonProperty("sender_address")]
        public string SenderHeaderValue { get; set; }

        [JsonProperty("send_on_behalf_of")]
        public string SendOnBehalfOf { get; set; }
    }
}
