/*
 * Holds the options and the selection shared by choice fields such as the combo box. Items is the
 * option list, and selectedIndex marks the chosen item, with -1 for none; when edit is true, a
 * value that matches no item can be kept instead. Every selection change goes through
 * InternalSelectedIndex, which writes the new value and redraws all widgets. SelectedIndex also
 * writes /I, and AttachPane matches text to items or keeps it as free text. PopulateField fills
 * Items and the index from /Opt and /V of a loaded dictionary, rewriting single-string options as
 * pairs.
 */
using System;
using Mivoza.Pdf.Core.IO;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core.Fonts;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Actions;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Forms
{
    public abstract class PdfListField : PdfField
    {
        /// <summary>
        /// isUnlistedValue is true while the field holds typed text that matches no item; edit
        /// mirrors the 262144 flag bit and allows such text.
        /// </summary>
        protected bool isUnlistedValue;
        protected bool edit;
        internal PdfListItemCollection activeQuery;

        /// <summary>
        /// -1 means nothing is selected; any other value indexes activeQuery.
        /// </summary>
        protected int selectedIndex = -1;
        internal PdfListField(string name)
            : base(name)
        {
            edit = false;
            isUnlistedValue = false;
            activeQuery = new PdfListItemCollection(this);
        }

        public PdfListItemCollection Items
        {
            get
            {
                return activeQuery;
            }
        }

        public bool Sort
        {
            get
            {
                int flags = FieldFlags;
                // Example: FieldFlags 524288 makes Sort true; setting it false masks with -524289,
                // the complement of 524288, and leaves the other bits.
                return (flags & 524288) == 524288;
            }
            set
            {
                int flags = FieldFlags;

                if (value)
                {
                    flags |= 524288;
                }
                else
                {
                    flags &= -524289;
                }

                FieldFlags = flags;
            }
        }

        public bool CommitOnSelectionChange
        {
            get
            {
                int flags = FieldFlags;
                // Bit 67108864 is read and written the same way as Sort's bit.
                return (flags & 67108864) == 67108864;
            }
            set
            {
                int flags = FieldFlags;

                if (value)
                {
                    flags |= 67108864;
                }
                else
                {
                    flags &= -67108865;
                }

                FieldFlags = flags;
            }
        }

        private int InternalSelectedIndex
        {
            get
            {
                return selectedIndex;
            }

            set
            {
                // Assigning the current index does nothing, so no value is written and no widget
                // is redrawn.
                if (selectedIndex != value)
                {
                    selectedIndex = value;

                    // The item's export value is written, or null when the selection is cleared;
                    // SelectedItem already reflects the new index.
                    base.SetFieldValue(selectedIndex != -1 ? SelectedItem.Value : null);

                    // Each widget rebuilds its appearance, which for combo box widgets draws the
                    // newly selected name.
                    for (int i = 0; i < Widgets.Count; i++)
                    {
                        Widgets[i].CreateAppearance();
                    }
                }
            }
        }

        public int SelectedIndex
        {
            get
            {
                return selectedIndex;
            }

            set
            {
                // Example: with 3 items, -1 to 2 are accepted and 3 throws.
                if (value < -1 || value >= activeQuery.Count)
                {
                    throw new ArgumentOutOfRangeException("SelectedIndex", "SelectedIndex can not be lower than -1 or greater than or equal to Items.Count");
                }

                isUnlistedValue = false;
                InternalSelectedIndex = value;

                PdfCosArray indexArray = null;

                if (selectedIndex >= 0)
                {
                    indexArray = new PdfCosArray(new double[] { selectedIndex });
                }

                // /I holds a one-element array with the index, for example [1]; with no selection
                // the entry is set to null.
                FieldDictionary[PdfNames.I] = indexArray;
            }
        }

        public PdfListItem SelectedItem
        {
            get
            {
                if (selectedIndex == -1)
                {
                    return null;
                }

                return activeQuery[selectedIndex];
            }

            set
            {
                // A null item gives index -1 and so clears the selection; any other item not in
                // Items throws.
                int index = activeQuery.IndexOf(value);

                if (index == -1 && value != null)
                {
                    throw new ArgumentOutOfRangeException("SelectedItem", "The item does not exist in the field.");
                }

                isUnlistedValue = false;
                SelectedIndex = index;
            }
        }

        internal string AttachPane
        {
            get
            {
                // Free text is returned as stored, with null giving an empty string rather than
                // null.
                if (isUnlistedValue)
                {
                    if (value == null)
                    {
                        return "";
                    }

                    return value.ToString();
                }

                // Otherwise this returns the export value of the selected item, or null when
                // nothing is selected.
                if (selectedIndex == -1)
                {
                    return null;
                }

                return activeQuery[selectedIndex].Value;
            }

            set
            {
                // Read-only fields ignore every assignment, so callers that must write lift
                // ReadOnly first.
                if (!ReadOnly)
                {
                    if (value == null)
                    {
                        isUnlistedValue = false;
                        InternalSelectedIndex = -1;
                    }
                    else
                    {
                        bool found = false;

                        // The first item whose export value equals the text is selected through
                        // SelectedIndex, so /I is written too.
                        for (int i = 0; i < activeQuery.Count; i++)
                        {
                            if (activeQuery[i].Value == value)
                            {
                                SelectedIndex = i;
                                found = true;
                                break;
                            }
                        }

                        if (!found)
                        {
                            // The selection is cleared first, since that writes a null value.
                            InternalSelectedIndex = -1;

                            // Unmatched text is kept only for editable fields; otherwise the
                            // selection simply stays cleared.
                            if (edit)
                            {
                                isUnlistedValue = true;
                                base.SetFieldValue(value);
                            }
                        }
                    }
                }
            }
        }

        internal protected void PopulateField()
        {
            // /V is read before any item is added, so each new item can be compared with it.
            string currentValue = FieldDictionary.GetKeyValueAsString("/V", null);
            edit = (FieldFlags & 262144) == 262144;

            // DisconnectDockingPane is true only while the items are loaded and is reset at the
            // end.
            activeQuery.DisconnectDockingPane = true;

            PdfCosArray options = FieldDictionary[PdfNames.Opt] as PdfCosArray;

            if (options != null)
            {
                for (int i = 0; i < options.Length; i++)
                {
                    PdfListItem item = null;
                    // Each /Opt entry is either an [export display] pair or a single string.
                    PdfCosArray pair = options.GetElement(i) as PdfCosArray;

                    if (pair != null)
                    {
                        string itemValue = null;
                        string itemName = null;

                        // Element 0 is the export value and element 1 the display name; a missing
                        // or non-string one copies the other, and an entry with neither is
                        // skipped. Example: [(b) (B)] gives name B and value b.
                        PdfCosString valueString = pair.GetElement(0) as PdfCosString;

                        if (valueString != null)
                        {
                            itemValue = valueString.Value;
                        }

                        PdfCosString nameString = pair.GetElement(1) as PdfCosString;

                        if (nameString != null)
                        {
                            itemName = nameString.Value;
                        }

                        if (itemValue == null)
                        {
                            itemValue = itemName;
                        }

                        if (itemName == null)
                        {
                            itemName = itemValue;
                        }

                        if (itemValue != null && itemName != null)
                        {
                            item = new PdfListItem(itemName, itemValue);
                        }
                    }
                    else
                    {
                        // A single string becomes an item whose name and value match, and its /Opt
                        // entry is rewritten as a pair, so (a) becomes [(a) (a)].
                        PdfCosString text = options.GetElement(i) as PdfCosString;

                        if (text != null)
                        {
                            item = new PdfListItem(text.Value, text.Value);
                            pair = new PdfCosArray();
                            pair.Add(new PdfCosString(text.Value));
                            pair.Add(new PdfCosString(text.Value));
                            options[i] = pair;
                        }
                    }

                    if (item != null)
                    {
                        activeQuery.Add(item);

                        // The index is set directly rather than through InternalSelectedIndex, so
                        // loading writes no value and redraws nothing; with duplicate values the
                        // last match wins.
                        if (item.Value == currentValue)
                        {
                            selectedIndex = activeQuery.Count - 1;
                        }
                    }
                }
            }

            activeQuery.DisconnectDockingPane = false;
        }

        /// <summary>
        /// null clears the selection; an int is used as the index through InternalSelectedIndex,
        /// without SelectedIndex's range check or /I write; anything else is matched as text
        /// through AttachPane.
        /// </summary>
        protected override void SetFieldValue(object value)
        {
            if (value == null)
            {
                InternalSelectedIndex = -1;
            }
            else if (value is int)
            {
                InternalSelectedIndex = (int)value;
            }
            else
            {
                AttachPane = value.ToString();
            }
        }

        internal override void ApplyFieldData(XfdfField manager)
        {
            // As in ApplyFieldDetail, ReadOnly is lifted so AttachPane accepts the XFDF value,
            // then restored.
            bool readOnly = ReadOnly;
            ReadOnly = false;
            AttachPane = manager.Value;
            ReadOnly = readOnly;
        }
    }
}
