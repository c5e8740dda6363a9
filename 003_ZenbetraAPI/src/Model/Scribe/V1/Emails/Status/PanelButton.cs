/*
 * Describes one panel button read from JSON: a caption, a callback or a list of actions, colours
 * for the normal, hover and click states, and a log id. Because of DefaultValueHandling.Populate,
 * Json.NET fills each colour field with its DefaultValue when the JSON omits it. Equals compares
 * the caption and the six colour strings ignoring case, then the action lists regardless of order.
 * Callback and LogId are left out. Hashing XORs the non-blank strings, using a case-insensitive
 * comparer, together with the action count. The object override, the comparer method and the ==
 * operator all route to the typed Equals.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using Newtonsoft.Json;
using Zenbetra.Common.Models;

namespace Zenbetra.API.Model.Scribe.V1.Emails.Status
{
    /// <summary>
    /// Implements both IEquatable and IEqualityComparer, so an instance can be handed to collection
    /// methods as a comparer. The comparer methods forward to the instance methods below.
    /// </summary>
    public class PanelButton : IEquatable<PanelButton>, IEqualityComparer<PanelButton>
    {
        #region Json properties
        /// <summary> Caption </summary>
        [JsonProperty("caption")]
        public string Caption { get; set; }

        /// <summary> Callback endpoint
        /// This option is mutually exclusive with `Actions`
        /// </summary>
        [JsonProperty("callback")]
        public string Callback { get; set; }

        /// <summary> Actions </summary>
        [JsonProperty("actions")]
        public List<TriggerAction> Actions { get; set; }

        /// <summary> Background for button state </summary>
        [JsonProperty("background", DefaultValueHandling = DefaultValueHandling.Populate)]
        [DefaultValue("Transparent")]
        public string Background { get; set; }

        /// <summary> Text Color for button state </summary>
        [JsonProperty("foreground", DefaultValueHandling = DefaultValueHandling.Populate)]
        [DefaultValue("#0A0A0A")]
        public string Foreground { get; set; }

        /// <summary> Background for button state </summary>
        [JsonProperty("background_hover", DefaultValueHandling = DefaultValueHandling.Populate)]
        [DefaultValue("Transparent")]
        public string BackgroundHover { get; set; }

        /// <summary> Text Color for button state </summary>
        [JsonProperty("foreground_hover", DefaultValueHandling = DefaultValueHandling.Populate)]
        [DefaultValue("#0A0A0A")]
        public string ForegroundHover { get; set; }

        /// <summary> Background for button state </summary>
        [JsonProperty("background_click", DefaultValueHandling = DefaultValueHandling.Populate)]
        [DefaultValue("Transparent")]
        public string BackgroundClick { get; set; }

        /// <summary> Text Color for button state </summary>
        [JsonProperty("foreground_click", DefaultValueHandling = DefaultValueHandling.Populate)]
        [DefaultValue("#0A0A0A")]
        public string ForegroundClick { get; set; }

        /// <summary> Log Id for button state </summary>
        [JsonProperty("log_id")]
        public string LogId { get; set; }

        #endregion

        /// <summary>
        /// Passes itself to the comparer form, so the hash is built from this button's own fields.
        /// </summary>
        public override int GetHashCode()
        {
            return GetHashCode(this);
        }

        public override bool Equals(object obj)
        {
            return this.Equals(obj as PanelButton);
        }

        public bool Equals(PanelButton panelButton)
        {
            if (object.ReferenceEquals(panelButton, null)) return false;
            if (object.ReferenceEquals(this, panelButton)) return true;
            if (this.GetType() != panelButton.GetType()) return false;

            // Every string is compared ignoring case under the invariant culture, so "Transparent"
            // and "transparent" match, while a null field matches only another null.
            if (!string.Equals(panelButton.Caption, this.Caption, StringComparison.InvariantCultureIgnoreCase)) return false;
            if (!string.Equals(panelButton.Background, this.Background, StringComparison.InvariantCultureIgnoreCase)) return false;
            if (!string.Equals(panelButton.Foreground, this.Foreground, StringComparison.InvariantCultureIgnoreCase)) return false;
            if (!string.Equals(panelButton.BackgroundHover, this.BackgroundHover, StringComparison.InvariantCultureIgnoreCase)) return false;
            if (!string.Equals(panelButton.ForegroundHover, this.ForegroundHover, StringComparison.InvariantCultureIgnoreCase)) return false;
            if (!string.Equals(panelButton.BackgroundClick, this.BackgroundClick, StringComparison.InvariantCultureIgnoreCase)) return false;
            if (!string.Equals(panelButton.ForegroundClick, this.ForegroundClick, StringComparison.InvariantCultureIgnoreCase)) return false;

            // Actions that are null on both sides skip this block and count as equal. A null on
            // one side only returns false.
            if (panelButton.Actions != null || Actions != null)
            {
                if (panelButton.Actions == null && Actions != null) return false;
                if (panelButton.Actions != null && Actions == null) return false;

                // Count is safe to read here, since a null on one side has already returned above.
                if (panelButton.Actions.Count != Actions.Count)
                    return false;

                if (panelButton.Actions != null && Actions != null)
                {
                    foreach (var action in Actions)
                    {
                        // Each action of this list must be found in the other through
                        // TriggerAction.Equals. With equal counts and order ignored, [A, B]
                        // matches [B, A].
                        if (!panelButton.Actions.Contains(action, new GenericCompare<TriggerAction>((trigger) => trigger.Equals(action))))
                        {
                            return false;
                        }
                    }

                }

            }


            // Callback and LogId are never checked, so buttons that differ only there are equal.
            return true;
        }

        /// <summary>
        /// This is the comparer entry point. x is dereferenced, so it must not be null, while a
        /// null y gives false.
        /// </summary>
        public bool Equals(PanelButton x, PanelButton y)
        {
            return x.Equals(y);
        }

        public int GetHashCode(PanelButton obj)
        {
            Int32 hash = 0;

            // A null argument hashes to 0 before any field is read.
            if (obj == null)
                return 0;

            // Null, empty and whitespace strings are skipped, so they add nothing to the hash. XOR
            // makes the order of these steps irrelevant.
            if (!string.IsNullOrWhiteSpace(Caption))
            {
                hash = hash ^ StringComparer.InvariantCultureIgnoreCase.GetHashCode(Caption);
            }

            if (!string.IsNullOrWhiteSpace(Background))
            {
                hash = hash ^ StringComparer.InvariantCultureIgnoreCase.GetHashCode(Background);
            }

            if (!string.IsNullOrWhiteSpace(BackgroundClick))
            {
                hash = hash ^ StringComparer.InvariantCultureIgnoreCase.GetHashCode(BackgroundClick);
            }

            if (!string.IsNullOrWhiteSpace(Foreground))
            {
                hash = hash ^ StringComparer.InvariantCultureIgnoreCase.GetHashCode(Foreground);
            }

            if (!string.IsNullOrWhiteSpace(ForegroundClick))
            {
                hash = hash ^ StringComparer.InvariantCultureIgnoreCase.GetHashCode(ForegroundClick);
            }

            if (!string.IsNullOrWhiteSpace(ForegroundHover))
            {
                hash = hash ^ StringComparer.InvariantCultureIgnoreCase.GetHashCode(ForegroundHover);
            }

            if (!string.IsNullOrWhiteSpace(BackgroundHover))
            {
                hash = hash ^ StringComparer.InvariantCultureIgnoreCase.GetHashCode(BackgroundHover);
            }

            if (Actions != null)
            {
                // Only the number of actions is used, since Equals ignores their order.
                hash = hash ^ Actions.Count.GetHashCode();
            }


            // For example, a button whose only non-blank string is its caption and which has two
            // actions hashes to the caption's case-insensitive hash XOR 2.
            return hash;
        }

        //Overloading == operator
        public static bool operator ==(PanelButton lhs, PanelButton rhs)
        {
            // Check for null on left side.
            if (object.ReferenceEquals(lhs, null))
            {
                // Reached only with a null lhs. Two nulls are equal, and a null lhs against a
                // button is not.
                if (object.ReferenceEquals(rhs, null))
                {
                    // null == null = true.
                    return true;
                }

                // Only the left side is null.
                return false;
            }

            // A null rhs reaches Equals here and yields false.
            return lhs.Equals(rhs);
        }

        /// <summary>
        /// Defined as the negation of ==, so the null rules there carry over unchanged.
        /// </summary>
        public static bool operator !=(PanelButton lhs, PanelButton rhs)
        {
            return !(lhs == rhs);
        }
    }
}
