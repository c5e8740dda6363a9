using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using Newtonsoft.Json;
using Zenbetra.Common.Models;

namespace Zenbetra.API.Model.Scribe.V1.Emails.Status
{
    /// <summary>
    /// A missing "background" is filled from its DefaultValue when read, because of Populate.
    /// Expandable and ExpandableCaption use the default Include handling, so their empty-string
    /// DefaultValue is not applied on read and an absent field stays null.
    /// </summary>
    public class Panel : IEquatable<Panel>
    {
        #region Json properties

        /// <summary>
        /// HTML template name
        /// This is the layout of the panel, think of it like a XAML control
        /// e.g. 'default'
        /// </summary>
        [JsonProperty("template_name")]
        public string TemplateName { get; set; }

        /// <summary>
        /// Additional styles
        /// The exact usage and what can be used here some how varies by client yet to be defined
        /// e.g. 'success' / 'error' / 'myStyleName'
        /// </summary>
        [JsonProperty("style")]
        public string Style { get; set; }

        /// <summary>
        /// Background color state
        /// This overwrites the background color set by 'style' if any
        /// e.g. 'danger'
        /// </summary>
        [JsonProperty("background", DefaultValueHandling = DefaultValueHandling.Populate)]
        [DefaultValue("ZenbetraEnforcerSolid70Brush")]
        public string Background { get; set; }

        /// <summary>
        /// Set of icons
        /// </summary>
        [JsonProperty("icon")]
        public PanelIcon PanelIcon { get; set; }

        /// <summary>
        /// Set of text content that can be rendered in the panel
        /// </summary>
        [JsonProperty("message_box")]
        public PanelMessageBox PanelMessageBox { get; set; }

        /// <summary>
        /// Set of buttons that contain URL callbacks.
        /// </summary>
        [JsonProperty("buttons")]
        public ObservableCollection<PanelButton> PanelButtons { get; set; }

        /// <summary>
        /// An additional piece of text that is rendered if the panel can contain extra details
        /// and a 'See More' button exists.
        /// </summary>
        [JsonProperty("expandable")]
        [DefaultValue("")]
        public string Expandable { get; set; }

        /// <summary>
        /// An additional (caption, button) piece of text that is rendered if the panel can contain extra details
        /// and a 'See More' button exists.
        /// </summary>
        [JsonProperty("expandable_caption")]
        [DefaultValue("")]
        public string ExpandableCaption { get; set; }
        #endregion

        /// <summary>
        /// XOR of the icon, the message box, the number of buttons and the non-blank
        /// strings. Null, empty and whitespace strings add nothing, so they hash alike.
        /// </summary>
        public override int GetHashCode()
        {
            int hash = 0;
            if (this.PanelIcon != null)
                hash = hash ^ this.PanelIcon.GetHashCode();

            if (this.PanelMessageBox != null)
                hash = hash ^ this.PanelMessageBox.GetHashCode();

            if (PanelButtons != null)
                hash = hash ^ this.PanelButtons.Count;

            if (!string.IsNullOrWhiteSpace(TemplateName))
                hash = hash ^ StringComparer.InvariantCultureIgnoreCase.GetHashCode(this.TemplateName);

            if (!string.IsNullOrWhiteSpace(this.Style))
                hash = hash ^ StringComparer.InvariantCultureIgnoreCase.GetHashCode(this.Style);

            if (!string.IsNullOrWhiteSpace(this.Background))
                hash = hash ^ StringComparer.InvariantCultureIgnoreCase.GetHashCode(this.Background);

            return hash;
        }

        public override bool Equals(object obj)
        {
            return this.Equals(obj as Panel);
        }

        public bool Equals(Panel panel)
        {
            if (object.ReferenceEquals(panel, null)) return false;
            if (object.ReferenceEquals(this, panel)) return true;
            if (this.GetType() != panel.GetType()) return false;

            // Uses the overloaded operators, so two null icons or two null message boxes match,
            // and null against non-null does not. The message box is compared by its Text only.
            if (panel.PanelIcon != this.PanelIcon) return false;
            if (panel.PanelMessageBox != PanelMessageBox) return false;

            // Strings ignore case under the invariant culture, so "Error" matches "error"; null
            // matches only null.
            if (!string.Equals(panel.TemplateName, this.TemplateName, StringComparison.InvariantCultureIgnoreCase)) return false;
            if (!string.Equals(panel.Style, this.Style, StringComparison.InvariantCultureIgnoreCase)) return false;
            if (!string.Equals(panel.Background, this.Background, StringComparison.InvariantCultureIgnoreCase)) return false;

            // for background comparison
            if (!string.Equals(panel.Background, this.Background, StringComparison.InvariantCultureIgnoreCase)) return false;

            // Buttons are compared as an unordered set by PanelButton.Equals, and two null lists
            // match.
            if (panel.PanelButtons != null || PanelButtons != null)
            {
                if (panel.PanelButtons == null && PanelButtons != null) return false;
                if (panel.PanelButtons != null && PanelButtons == null) return false;

                if (panel.PanelButtons.Count != PanelButtons.Count)
                    return false;

                if (panel.PanelButtons != null && PanelButtons != null)
                {
                    foreach (var pButton in PanelButtons)
                    {
                        if (!panel.PanelButtons.Contains(pButton, new GenericCompare<PanelButton>((panel_button) => panel_button.Equals(pButton))))
                        {
                            return false;
                        }
                    }
                }
            }

            // Expandable and ExpandableCaption take no part, so a change confined to them does not
            // make two panels differ.
            return true;
        }

        //Overloading == operator
        public static bool operator ==(Panel lhs, Panel rhs)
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

        public static bool operator !=(Panel lhs, Panel rhs)
        {
            return !(lhs == rhs);
        }

    }
}
