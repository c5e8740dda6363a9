using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Converters;
using Zenbetra.Common.Models;

namespace Zenbetra.API.Model.Scribe.V1.Emails.Status
{
    /// <summary>
    /// Action, Method and DeleteMethod are read and written as the enum members' texts. Equality and
    /// hashing cover only Panel, Message and MoreDetails. Two actions that differ only in Action
    /// type, Compliance, the flags, TickRecipients, Method, Path, Body, Query or DeleteMethod
    /// compare equal.
    /// </summary>
    public class TriggerAction : IEquatable<TriggerAction>, IEqualityComparer<TriggerAction>
    {
        #region Json properties
        /// <summary> A trigger action </summary>
        [JsonProperty("action")]
        [JsonConverter(typeof(StringEnumConverter))]
        public TriggerActionType Action { get; set; }

        /// <summary> Information about the message trigger. e.g. 'You are sending to external domain' </summary>
        [JsonProperty("message")]
        public string Message { get; set; }

        /// <summary> The warning panel to render in the warning pane </summary>
        [JsonProperty("warning_panel")]
        public Panel Panel { get; set; }

        /// <summary> Any more details for the organization on how to resolve, needs a call to action button. </summary>
        [JsonProperty("more_details")]
        public string MoreDetails { get; set; }

        /// <summary> Warning Pane Parameter. Contains the different types of text values. </summary>
        [JsonProperty("compliance")]
        public Compliance Compliance { get; set; }

        /// <summary> Parameter given warning pane values. Display Justification text area on the warning pane </summary>
        [JsonProperty("show_justification")]
        public bool ShowJustification { get; set; }

        /// <summary> If display justification text area, send it to override. </summary>
        [JsonProperty("show_request_override")]
        public bool ShowRequestOverride { get; set; }

        /// <summary> Display which recipients to pre-select/pre-tick </summary>
        [JsonProperty("tick_recipients")]
        public List<string> TickRecipients { get; set; }

        /// <summary> Request Method used </summary>
        [JsonProperty("method")]
        [JsonConverter(typeof(StringEnumConverter))]
        public HttpMethodType Method { get; set; }

        /// <summary> Path </summary>
        [JsonProperty("path")]
        public string Path { get; set; }

        /// <summary> Body </summary>
        [JsonProperty("body")]
        public JObject Body { get; set; }

        /// <summary> Query </summary>
        [JsonProperty("query")]
        public string Query { get; set; }

        /// <summary> Delete Method </summary>
        [JsonProperty("delete_method")]
        [JsonConverter(typeof(StringEnumConverter))]
        public DeleteMethod DeleteMethod { get; set; }
        #endregion

        public override int GetHashCode()
        {
            return GetHashCode(this);
        }

        public override bool Equals(object obj)
        {
            return this.Equals(obj as TriggerAction);
        }

        public bool Equals(TriggerAction triggerAction)
        {
            if (object.ReferenceEquals(triggerAction, null)) return false;
            if (object.ReferenceEquals(this, triggerAction)) return true;
            if (this.GetType() != triggerAction.GetType()) return false;
            // Uses Panel's overloaded operator, so two null panels match and null against non-null
            // does not.
            if (triggerAction.Panel != this.Panel) return false;

            // Message and MoreDetails ignore case under the invariant culture; null matches only
            // null.
            if (!string.Equals(triggerAction.Message, this.Message, StringComparison.InvariantCultureIgnoreCase)) return false;
            if (!string.Equals(triggerAction.MoreDetails, this.MoreDetails, StringComparison.InvariantCultureIgnoreCase)) return false;

            return true;
        }

        /// <summary>
        /// x must be non-null; y may be null and then gives false.
        /// </summary>
        public bool Equals(TriggerAction x, TriggerAction y)
        {
            return x.Equals(y);
        }

        /// <summary>
        /// Returns 0 for a null argument. The result XORs the Panel hash with the non-blank Message
        /// and MoreDetails, so blank and null text hash alike.
        /// </summary>
        public int GetHashCode(TriggerAction obj)
        {
            int hash = 0;

            if (obj == null)
                return 0;

            if (obj.Panel != null)
            {
                hash = hash ^ obj.Panel.GetHashCode();
            }

            if (!string.IsNullOrWhiteSpace(obj.Message))
            {
                hash = hash ^ StringComparer.InvariantCultureIgnoreCase.GetHashCode(obj.Message);
            }

            if (!string.IsNullOrWhiteSpace(obj.MoreDetails))
            {
                hash = hash ^ StringComparer.InvariantCultureIgnoreCase.GetHashCode(obj.MoreDetails);
            }

            return hash;
        }

        //Overloading == operator
        public static bool operator ==(TriggerAction lhs, TriggerAction rhs)
        {
            // Check for null on left side.
            if (object.ReferenceEquals(lhs, null))
            {
                if (object.ReferenceEquals(rhs, null))
                {
                    // null == null = true.
                    return true;
                }

                // Only the left side is null.
                return false;
            }

            return lhs.Equals(rhs);
        }

        public static bool operator !=(TriggerAction lhs, TriggerAction rhs)
        {
            return !(lhs == rhs);
        }
    }
}
