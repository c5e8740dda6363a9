/*
 * Holds the text, title and body shown in a warning panel, each marked with an empty-string
 * DefaultValue attribute. Value equality looks only at Text. Equals compares Text ignoring case
 * under the invariant culture, and GetHashCode hashes Text the same way. So two boxes holding
 * "Done" and "DONE" with different titles or bodies are equal and hash alike.
 */
using System;
using System.ComponentModel;
using Newtonsoft.Json;

namespace Zenbetra.API.Model.Scribe.V1.Emails.Status
{
	public class PanelMessageBox : IEquatable<PanelMessageBox>
	{
        /// <summary> Text </summary>
        [JsonProperty("text")]
		[DefaultValue("")]
        public string Text { get; set; }

		/// <summary> Title </summary>
        [JsonProperty("title")]
		[DefaultValue("")]
		public string Title { get; set; }

        /// <summary> Body </summary>
        [JsonProperty("body")]
		[DefaultValue("")]
		public string Body { get; set; }

		public override int GetHashCode()
		{
			// A null Text hashes to 0, while an empty Text still goes through the comparer.
			return this.Text != null ? StringComparer.InvariantCultureIgnoreCase.GetHashCode(this.Text) : 0;
		}

		public override bool Equals(object obj)
		{
			return this.Equals(obj as PanelMessageBox);
		}

		public bool Equals(PanelMessageBox panelMessageBox)
		{
            if (object.ReferenceEquals(panelMessageBox, null)) return false;
            if (object.ReferenceEquals(this, panelMessageBox)) return true;
            if (this.GetType() != panelMessageBox.GetType()) return false;

            if (!string.Equals(panelMessageBox.Text, this.Text, StringComparison.InvariantCultureIgnoreCase)) return false;

			return true;
		}

		//Overloading == operator
		public static bool operator ==(PanelMessageBox lhs, PanelMessageBox rhs)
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

            // A non-null lhs hands off to Equals, which returns false for a null rhs.
            return lhs.Equals(rhs);
		}

		public static bool operator !=(PanelMessageBox lhs, PanelMessageBox rhs)
		{
			return !(lhs == rhs);
		}
	}
}
