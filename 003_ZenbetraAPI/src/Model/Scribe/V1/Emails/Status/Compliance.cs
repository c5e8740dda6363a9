/*
 * Holds settings for forwarding email, mapped to JSON names through Newtonsoft.Json, and gives
 * them value equality. Strings and recipient addresses match ignoring case under the invariant
 * culture, and recipient order is ignored. The == and != operators route to the typed Equals, so
 * they agree with it and with GetHashCode.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Zenbetra.Common.Models;
using Newtonsoft.Json;

namespace Zenbetra.API.Model.Scribe.V1.Emails.Status {
    public class Compliance : IEquatable<Compliance> {
        [JsonProperty("forward_to")]
        public List<string> To { get; set; }

        [JsonProperty("forward_subject")]
        public string Subject { get; set; }

        [JsonProperty("only_email_on_request")]
        public bool OnlyEmailOnRequest { get; set; }

        [JsonProperty("initial_message_forward")]
        public string InitialMessageForward { get; set; }

        [JsonProperty("final_message_forward")]
        public string FinalMessageForward { get; set; }

        /// <summary>
        /// Combines the flag's hash with the recipient count and the case-insensitive hashes of
        /// non-blank strings by XOR. Only the count of To is used, so instances that Equals treats
        /// as equal, holding the same addresses in any order, get the same hash.
        /// </summary>
        public override int GetHashCode() {
            int hash = 0;
            hash = OnlyEmailOnRequest.GetHashCode();

            if (To != null)
                hash ^= To.Count.GetHashCode();
            if (!string.IsNullOrWhiteSpace(Subject))
                hash ^= StringComparer.InvariantCultureIgnoreCase.GetHashCode(Subject);
            if (!string.IsNullOrWhiteSpace(InitialMessageForward))
                hash ^= StringComparer.InvariantCultureIgnoreCase.GetHashCode(InitialMessageForward);
            if (!string.IsNullOrWhiteSpace(FinalMessageForward))
                hash ^= StringComparer.InvariantCultureIgnoreCase.GetHashCode(FinalMessageForward);

            return hash;
        }

        public override bool Equals(Object obj) {
            return Equals(obj as Compliance);
        }

        /// <summary>
        /// Returns false at the first field that differs. A subclass instance never equals a base
        /// instance, because the run-time types must match.
        /// </summary>
        public bool Equals(Compliance compliance) {
            if (compliance is null)
                return false;

            if (ReferenceEquals(this, compliance))
                return true;

            if (GetType() != compliance.GetType())
                return false;

            if (!String.Equals(compliance.Subject, this.Subject, StringComparison.InvariantCultureIgnoreCase))
                return false;

            if (compliance.OnlyEmailOnRequest != this.OnlyEmailOnRequest)
                return false;

            if (!String.Equals(compliance.InitialMessageForward, this.InitialMessageForward, StringComparison.InvariantCultureIgnoreCase))
                return false;

            if (!String.Equals(compliance.FinalMessageForward, this.FinalMessageForward, StringComparison.InvariantCultureIgnoreCase))
                return false;

            // Two null lists match, and exactly one null list fails. Otherwise the counts must
            // agree, and then each address here is looked up in the other list ignoring case, so
            // ["A@x","b@x"] equals ["B@X","a@x"].
            if (compliance.To is object || To is object) {
                if (compliance.To is object && To is null)
                    return false;
                if (compliance.To is null && To is object)
                    return false;

                if (compliance.To.Count != To.Count)
                    return false;

                if (compliance.To is object && To is object) {
                    foreach (var to in this.To) {
                        if (!compliance.To.Contains(to, new GenericCompare<string>(to_address => String.Equals(to_address, to, StringComparison.InvariantCultureIgnoreCase))))
                            return false;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Checks for null before calling Equals so that a null left side does not throw, and null
        /// == null is true.
        /// </summary>
        public static bool operator == (Compliance lhs, Compliance rhs) {
            if (lhs is null) {
                if (rhs is null)
                    return true;
                return false;
            }

            return lhs.Equals(rhs);
        }

        public static bool operator != (Compliance lhs, Compliance rhs) => !(lhs == rhs);
    }
}
