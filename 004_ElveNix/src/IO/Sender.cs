/*
 * Sender details on top of Contact: four address fields serialized by Json.NET, plus a value
 * equality that also requires the Contact part to match.
 */
using Newtonsoft.Json;
using System;

namespace ElveNix.IO
{
    public class Sender : Contact, IEquatable<Sender>
    {
        [JsonProperty("from_address")]
        public string FromAddress { get; set; }

        [JsonProperty("reply_address")]
        public string ReplyAddress { get; set; }

        [JsonProperty("sender_address")]
        public string SenderAddress { get; set; }

        [JsonProperty("send_on_behalf_of")]
        public string SendOnBehalfOf { get; set; }

        /// <summary>
        /// A null argument throws ArgumentNullException rather than returning false. Each address
        /// pair is compared with InvariantCultureIgnoreCase, so values that differ only in letter
        /// case match and two nulls match, while null against an empty string does not. The result
        /// is true only when base.Equals also holds.
        /// </summary>
        public bool Equals(Sender other)
        {
            if (other == null)
            {
                throw new ArgumentNullException(nameof(other));
            }

            var fromAddressEquality = string.Equals(this.FromAddress, other.FromAddress, StringComparison.InvariantCultureIgnoreCase);
            var replyAddressEquality = string.Equals(this.ReplyAddress, other.ReplyAddress, StringComparison.InvariantCultureIgnoreCase);
            var senderAddressEquality = string.Equals(this.SenderAddress, other.SenderAddress, StringComparison.InvariantCultureIgnoreCase);
            var sendOnBehalfOfEquality = string.Equals(this.SendOnBehalfOf, other.SendOnBehalfOf, StringComparison.InvariantCultureIgnoreCase);

            return base.Equals(other) && fromAddressEquality && replyAddressEquality && senderAddressEquality && sendOnBehalfOfEquality;
        }
    }
}
