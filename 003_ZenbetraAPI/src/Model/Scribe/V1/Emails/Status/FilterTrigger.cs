/*
 * Holds one filter trigger read from JSON and defines value equality over it. Equals compares
 * Address ignoring case, requires both action lists to be null together or to be the same length
 * with every action of this list found in the other, and then matches Resolved and FilterId. LogId
 * plays no part in equality. The object override, the two-argument comparer method and the ==
 * operator all route to the typed Equals, and the hash override routes to the one-argument
 * GetHashCode.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Newtonsoft.Json;
using Zenbetra.Common.Models;

namespace Zenbetra.API.Model.Scribe.V1.Emails.Status
{
    public class FilterTrigger : IEqualityComparer<FilterTrigger>, IEquatable<FilterTrigger>
    {
        [JsonProperty("address")]
        public string Address { get; set; }

        [JsonProperty("actions")]
        public ObservableCollection<TriggerAction> TriggerActions { get; set; }

        [JsonProperty("filter_id")]
        public int FilterId { get; set; }

        [JsonProperty("log_id")]
        public int LogId { get; set; }

        [JsonProperty("resolved")]
        public bool Resolved { get; set; }

        public override int GetHashCode()
        {
            return GetHashCode(this);
        }

        public override bool Equals(object obj)
        {
            return this.Equals(obj as FilterTrigger);
        }

        public bool Equals(FilterTrigger filter)
        {
            if (object.ReferenceEquals(filter, null)) return false;
            if (object.ReferenceEquals(this, filter)) return true;
            if (this.GetType() != filter.GetType()) return false;
            // A null Address equals only another null Address, so a null Address and an empty one
            // are different, while "A@x" and "a@X" match.
            if (!string.Equals(filter.Address, Address, StringComparison.InvariantCultureIgnoreCase)) return false;

            // When both action lists are null the block is skipped and they count as equal. A null
            // on one side only returns false.
            if (filter.TriggerActions != null || TriggerActions != null)
            {
                if (filter.TriggerActions == null && TriggerActions != null) return false;
                if (filter.TriggerActions != null && TriggerActions == null) return false;

                // Reading Count is safe here, because a null on just one side has already
                // returned.
                if (filter.TriggerActions.Count != TriggerActions.Count)
                    return false;

                if (filter.TriggerActions != null && TriggerActions != null)
                {
                    foreach (var triggerAction in TriggerActions)
                    {
                        // Order is ignored: each action of this list is looked up in the other
                        // through TriggerAction.Equals, so [A, B] matches [B, A].
                        if (!filter.TriggerActions.Contains(triggerAction, new GenericCompare<TriggerAction>((trigger) => trigger.Equals(triggerAction))))
                        {
                            return false;
                        }
                    }
                }

            }

            // LogId is not compared, so triggers that differ only in log id are equal.
            return Resolved == filter.Resolved &&
                   FilterId == filter.FilterId;
        }

        /// <summary>
        /// This is the comparer entry point. x is dereferenced, so it must not be null, while a
        /// null y gives false.
        /// </summary>
        public bool Equals(FilterTrigger x, FilterTrigger y)
        {
            return x.Equals(y);
        }

        public int GetHashCode(FilterTrigger obj)
        {
            Int32 hash = 0;

            // A null argument hashes to 0.
            if (obj == null)
                return 0;

            hash = this.FilterId.GetHashCode();

            hash = hash ^ this.Resolved.GetHashCode();

            if (obj.TriggerActions != null)
                hash = hash ^ this.TriggerActions.GetHashCode();

            if (!string.IsNullOrWhiteSpace(obj.Address))
            {
                hash = hash ^ obj.Address.GetHashCode();
            }
            return this.FilterId;
        }

        //Overloading == operator
        public static bool operator ==(FilterTrigger lhs, FilterTrigger rhs)
        {
            // Check for null on left side.
            if (object.ReferenceEquals(lhs, null))
            {
                // Reached only when lhs is null. Two nulls are equal, and a null lhs against a
                // trigger is not. A non-null lhs goes to Equals, which returns false for a null
                // rhs.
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

        public static bool operator !=(FilterTrigger lhs, FilterTrigger rhs)
        {
            return !(lhs == rhs);
        }
    }
}
