/*
 * Names an icon for the warning panel, read from the JSON field "name", and gives it
 * case-insensitive value equality on that name. GetHashCode returns 0 for a null, empty or
 * whitespace name, and otherwise the invariant-culture case-insensitive hash, so names that are
 * equal ignoring case hash alike.
 */
using System;
using Newtonsoft.Json;

namespace Zenbetra.API.Model.Scribe.V1.Emails.Status
{
	public class PanelIcon : IEquatable<PanelIcon>
	{
        [JsonProperty("name")]
		public string Name { get; set; }

        public override int GetHashCode()
        {
            if (!string.IsNullOrWhiteSpace(Name))
            {
                return StringComparer.InvariantCultureIgnoreCase.GetHashCode(this.Name);
            }

            return 0;
        }

		public override bool Equals(object obj)
		{
			return this.Equals(obj as PanelIcon);
		}

		public bool Equals(PanelIcon panelIcon)
		{
            if (object.ReferenceEquals(panelIcon, null)) return false;
            if (object.ReferenceEquals(this, panelIcon)) return true;
            if (this.GetType() != panelIcon.GetType()) return false;

            // A null Name equals only another null Name. A blank name and a null name therefore
            // differ, though both hash to 0.
            if (!string.Equals(panelIcon.Name, this.Name, StringComparison.InvariantCultureIgnoreCase)) return false;

			return true;
		}

		//Overloading == operator
		public static bool operator ==(PanelIcon lhs, PanelIcon rhs)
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

		public static bool operator !=(PanelIcon lhs, PanelIcon rhs)
		{
			return !(lhs == rhs);
		}
	}
}
