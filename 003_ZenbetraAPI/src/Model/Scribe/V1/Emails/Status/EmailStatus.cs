using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Zenbetra.Common.Models;

namespace Zenbetra.API.Model.Scribe.V1.Emails.Status
{
    /// <summary>
    /// Opt-in serialization: only members marked JsonProperty are read or written, so FirstPolled,
    /// IsResolved and HasWarningPane never travel in the payload.
    /// </summary>
    [Serializable]
    [JsonObject(nameof(EmailStatus), MemberSerialization = MemberSerialization.OptIn)]
    public class EmailStatus : IEquatable<EmailStatus>
    {
        [JsonProperty("id")]
        public string Id { get; set; }

        /// <summary>
        /// Read and written as the enum member's text, such as "failed" or "not_found", rather than its
        /// number.
        /// </summary>
        [JsonProperty("status")]
        [JsonConverter(typeof(StringEnumConverter))]
        public EmailStatusType Status { get; set; }

        [JsonProperty("triggers")]
        public ObservableCollection<FilterTrigger> FilterTriggers { get; set; }

        [JsonProperty("date_created")]
        public DateTimeOffset DateCreated { get; set; }

        [JsonProperty("date_modified")]
        public DateTimeOffset DateModified { get; set; }

        /// <summary>
        /// Set on the client only; it is not in the JSON and takes no part in Equals or
        /// GetHashCode.
        /// </summary>
        [JsonIgnore]
        public DateTimeOffset FirstPolled { get; set; }
        
        /// <summary>
        /// A not_found status is never resolved, and a null trigger list counts as resolved. Each
        /// trigger may carry only show_warning_panel actions, and if it carries any it must be
        /// marked Resolved. An empty or null action list passes. For example, a trigger with one
        /// unresolved panel action gives false, and the same trigger with Resolved set gives true.
        /// </summary>
        [JsonIgnore]
        public bool IsResolved
        {
            get
            {
                if (this.Status == EmailStatusType.NotFound)
                    return false;

                if (FilterTriggers != null)
                {
                    foreach (var filterTrigger in FilterTriggers)
                    {
                        if (filterTrigger.TriggerActions == null)
                            continue;

                        // One action of any other type is enough to make the status unresolved,
                        // whatever the trigger's Resolved flag says.
                        var nonWarningPaneCount = filterTrigger.TriggerActions.Where((ta) => ta.Action != TriggerActionType.WarningPane).Count();
                        if (filterTrigger.TriggerActions.Any(ta => ta.Action == TriggerActionType.WarningPane) && !filterTrigger.Resolved)
                            return false;

                        if (nonWarningPaneCount > 0)
                            return false;
                    }
                }

                return true;
            }
        }

        /// <summary>
        /// True only when Status is failed and at least one trigger has a show_warning_panel action.
        /// Null trigger or action lists are skipped rather than failing.
        /// </summary>
        [JsonIgnore]
        public bool HasWarningPane
        {
            get
            {
                if (Status == EmailStatusType.failed && FilterTriggers != null)
                {
                    foreach (var filterTrigger in FilterTriggers)
                    {
                        var actions = filterTrigger.TriggerActions;
                        if (actions != null)
                        {
                            foreach (var triggerAction in actions)
                            {
                                if (triggerAction.Action == TriggerActionType.WarningPane)
                                {
                                    return true;
                                }
                            }
                        }
                    }
                }

                return false;
            }
        }

        public override bool Equals(object obj)
        {
            return this.Equals(obj as EmailStatus);
        }

        /// <summary>
        /// Sums the ASCII bytes of Id, so an Id of "ab" starts at 97 + 98 = 195. That sum is then
        /// XORed with the number of triggers and with the Status value.
        /// </summary>
        public override int GetHashCode()
        {
            int hash = 0;

            var ids = Encoding.ASCII.GetBytes(Id);
            foreach (byte id in ids)
            {
                hash += id;
            }

            if (FilterTriggers != null)
                hash = hash ^ FilterTriggers.Count;

            hash = hash ^ this.Status.GetHashCode();

            return hash;
        }

        /// <summary>
        /// Compares Id, Status and the triggers. Dates and FirstPolled are left out, so a status
        /// differs only when its content does.
        /// </summary>
        public bool Equals(EmailStatus p)
        {
            if (object.ReferenceEquals(p, null)) return false;
            if (object.ReferenceEquals(this, p)) return true;
            if (this.GetType() != p.GetType()) return false;

            // Two null trigger lists match; a null list never matches a non-null one.
            if (p.FilterTriggers != null || FilterTriggers != null)
            {
                if (p.FilterTriggers == null && FilterTriggers != null) return false;
                if (p.FilterTriggers != null && FilterTriggers == null) return false;

                if (p.FilterTriggers.Count != FilterTriggers.Count)
                    return false;

                if (p.FilterTriggers != null && FilterTriggers != null)
                {
                    // Order is ignored. Only this side's triggers are looked up in the other, so
                    // duplicates are not paired one-to-one.
                    foreach (var filterTrigger in FilterTriggers)
                    {
                        if (!p.FilterTriggers.Contains(filterTrigger, new GenericCompare<FilterTrigger>((trigger) => trigger.Equals(filterTrigger))))
                        {
                            return false;
                        }
                    }
                }
            }

            // Id uses ordinal, case-sensitive comparison, unlike the case-insensitive string
            // checks in the nested types.
            return this.Status == p.Status && Id == p.Id;
        }

        //Overloading == operator
        public static bool operator ==(EmailStatus lhs, EmailStatus rhs)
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

            // A non-null left side goes to Equals, which returns false for a null right side.
            return lhs.Equals(rhs);
        }

        public static bool operator !=(EmailStatus lhs, EmailStatus rhs)
        {
            return !(lhs == rhs);
        }
    }
}
