/*
 * Models a radio button group as one PDF button field whose widgets are the individual buttons. It
 * maps selection by index, by export value and by a plain checked state onto those widgets. The
 * flag properties read and write single bits of FieldFlags. The public constructor builds a new
 * /Btn field dictionary with the radio flag set, while the internal one wraps an existing
 * dictionary. FDF and XFDF import go through AttachPane, with ReadOnly lifted around the write and
 * restored afterwards.
 */
using System;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;
using PdfNames=Mivoza.Pdf.Core.PdfNames;

namespace Mivoza.Pdf.Forms
{
    public class PdfRadioButtonField : PdfField
    {
        public PdfRadioButtonField(string name) : base(name)
        {
            CheckFieldNamePartValidity(name);

            Type = PdfFieldType.RadioButton;

            FieldDictionary[PdfNames.FT] = PdfNames.Btn;
            FieldDictionary[PdfNames.T] = new PdfCosString(name);
            // A new group starts with /V set to Off, meaning nothing is selected, and an empty
            // /Kids array for its buttons.
            FieldDictionary[PdfNames.V] = PdfNames.Off;
            FieldDictionary[PdfNames.Kids] = new PdfCosArray();
            // 32768 is bit 16, the Radio flag among the PDF field flags.
            FieldDictionary[PdfNames.Ff] = new PdfCosNumber(32768);

            ParentField = FieldDictionaryHelper.ExitDrive(FieldDictionary);
        }

        internal PdfRadioButtonField(string fieldName, PdfCosDictionary dictionary, bool setName) : base(fieldName)
        {
            CheckFieldNamePartValidity(fieldName);

            Type = PdfFieldType.RadioButton;
            FieldDictionary = dictionary;
            // With setName false, the stored name and ParentField stay as the base constructor
            // left them; InitializeField runs either way.
            if (setName == true)
            {
                name = fieldName;
                ParentField = FieldDictionaryHelper.ExitDrive(FieldDictionary);
            }
            InitializeField();
        }

        public bool NoToggleToOff
        {
            get
            {
                int flags = FieldFlags;
                // Bit 15, value 16384, is NoToggleToOff among the PDF field flags; the setter
                // changes only that bit.
                return (flags & 16384) == 16384;
            }
            set
            {
                int flags = FieldFlags;

                if (value == true)
                    flags |= 16384;
                else
                    flags &= ~16384;

                FieldFlags = flags;
            }
        }

        public bool RadiosInUnison
        {
            get
            {
                int flags = FieldFlags;
                // Bit 26, value 33554432, is RadiosInUnison among the PDF field flags; the setter
                // changes only that bit.
                return (flags & 33554432) == 33554432;
            }
            set
            {
                int flags = FieldFlags;

                if (value == true)
                    flags |= 33554432;
                else
                    flags &= ~33554432;

                FieldFlags = flags;
            }
        }

        public int SelectedIndex
        {
            get
            {
                // The first checked widget wins; the result is -1 when none is checked or there
                // are no widgets.
                int index = -1;

                for (int i = 0; i < Widgets.Count; i++)
                {
                    var fWidget = Widgets[i] as PdfRadioButtonWidget;

                    if (fWidget.Checked)
                    {
                        index = i;
                        break;
                    }
                }

                return index;
            }
            set
            {
                // The valid range is -1 to Count minus 1, so with 3 widgets a value of 3 throws
                // and -1 clears the selection.
                if (value < -1 || value >= Widgets.Count)
                    throw new ArgumentOutOfRangeException(nameof(SelectedIndex), "SelectedIndex is out of range.");

                if (value == -1)
                {
                    Checked = false;
                    return;
                }

                // Only the chosen widget is set here; this setter unchecks no other widget itself.
                var fWidget = Widgets[value] as PdfRadioButtonWidget;
                fWidget.Checked = true;
            }
        }

        internal string AttachPane
        {
            get
            {
                // Reads the export value of the selected widget through the check widget type, and
                // returns null when nothing is selected.
                if (SelectedIndex != -1)
                {
                    string exportValue = (Widgets[SelectedIndex] as PdfCheckWidget).ExportValue;
                    return exportValue;
                }
                return null;
            }
            set
            {
                // Null and Off both clear the selection, matching the Off value the constructor
                // writes.
                if (value == null || value == "Off")
                {
                    SelectedIndex = -1;
                    return;
                }

                bool found = false;

                for (int i = 0; i < Widgets.Count; i++)
                {
                    if ((Widgets[i] as PdfCheckWidget).ExportValue == value)
                    {
                        SelectedIndex = i;
                        found = true;
                        break;
                    }
                }

                // An unknown value throws, for example Maybe when the export values are Yes and
                // No; only the empty string clears the selection instead.
                if (found == false)
                {
                    if (value != string.Empty)
                        throw new ArgumentOutOfRangeException("SelectedValue", "Field \"" + Name + "\" does" + " not contain the value \"" + value + "\"");

                    SelectedIndex = -1;
                }
            }
        }

        public bool Checked
        {
            get
            {
                bool isChecked = false;

                // True when any widget is checked; every widget is visited, with no early exit.
                for (int i = 0; i < Widgets.Count; i++)
                {
                    var fWidget = Widgets[i] as PdfRadioButtonWidget;

                    isChecked = isChecked || fWidget.Checked;
                }

                return isChecked;
            }
            set
            {
                // Gives every widget the same state, so true checks all buttons of the group
                // rather than one.
                for (int i = 0; i < Widgets.Count; i++)
                {
                    var fWidget = Widgets[i] as PdfRadioButtonWidget;

                    fWidget.Checked = value;
                }
            }
        }

        protected override object GetFieldValue()
        {
            for (int i = 0; i < Widgets.Count; i++)
            {
                var fWidget = Widgets[i] as PdfRadioButtonWidget;

                if (fWidget.Checked)
                {
                    return fWidget.ExportValue;
                }
            }

            // Returns an empty string, not null, when no button is checked.
            return "";
        }

        protected override void SetFieldValue(object value)
        {
            if (value == null)
            {
                Checked = false;
                return;
            }

            // A bool acts on every widget through Checked; any other object is matched by its
            // ToString text, so the number 2 matches an export value of 2.
            if (value.GetType() == typeof(bool))
            {
                Checked = (bool) value;
                return;
            }

            string cValue = value.ToString();
            // All buttons are unchecked first, so a value that no widget exports leaves the group
            // with nothing selected.
            Checked = false;

            for (int i = 0; i < Widgets.Count; i++)
            {
                var fWidget = Widgets[i] as PdfRadioButtonWidget;

                if (fWidget.ExportValue == cValue)
                {
                    fWidget.Checked = true;
                    break;
                }
            }
        }

        protected override void SetFieldDefaultValue(object value)
        {
            if (value != Value)
            {
                // A null default is written as a name built from empty text.
                string nValue = value != null ? value.ToString() : "";
                FieldDictionary[PdfNames.DV] = new PdfCosName(nValue);
            }
        }

        internal override void ApplyFieldDetail(FDFFieldNode data)
        {
            bool readOnly = ReadOnly;
            // ReadOnly is lifted so the selection can change, and it is put back before the base
            // class applies its own data.
            ReadOnly = false;

            if (data.Value.Length > 0)
            {
                // An FDF value may arrive as a name, so /Yes becomes Yes; an empty value leaves
                // the selection alone.
                int start = data.Value.StartsWith("/", StringComparison.Ordinal) ? 1 : 0;
                AttachPane = data.Value.Substring(start);
            }

            ReadOnly = readOnly;
            base.ApplyFieldDetail(data);

            // long.MaxValue marks a flag field as absent; a full flag set decides NoToggleToOff
            // outright and skips the set and clear masks.
            if (data.FieldFlags != long.MaxValue)
            {
                NoToggleToOff = (data.FieldFlags & 16384) == 16384;
                return;
            }

            if (data.SetFieldFlags != long.MaxValue)
            {
                // The set mask can only turn the flag on.
                NoToggleToOff = NoToggleToOff || (data.SetFieldFlags & 16384) == 16384;
            }

            // Bit 16384 set here clears NoToggleToOff, the reverse of the two sources above; a mask
            // without it keeps the flag.
            if (data.ClearFieldFlags != long.MaxValue)
                NoToggleToOff = NoToggleToOff && !((data.ClearFieldFlags & 16384) == 16384);
        }

        internal override void ApplyFieldData(XfdfField manager)
        {
            bool readOnly = ReadOnly;
            ReadOnly = false;

            // A null value clears the selection through AttachPane, and an unknown non-empty value
            // throws.
            AttachPane = manager.Value;

            ReadOnly = readOnly;
        }
    }
}
