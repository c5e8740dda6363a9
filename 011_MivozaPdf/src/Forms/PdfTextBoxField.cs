#region

using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.Text;
using Mivoza.Pdf.Pcl;

#endregion

namespace Mivoza.Pdf.Forms
{
    /// <summary>
    /// Represents interactive form field with single line or multiple lines of editable text.
    /// </summary>
    public class PdfTextBoxField : PdfField
    {
        /// <summary>
        /// Bit values of the field flags (/Ff); for example 4096 is bit 13, multiline.
        /// </summary>
        private const int MultilineFlag = 4096;
        private const int PasswordFlag = 8192;
        private const int FileSelectFlag = 1048576;
        private const int DoNotSpellCheckFlag = 4194304;
        private const int DoNotScrollFlag = 8388608;
        private const int CombFlag = 16777216;
        private const int RichTextFlag = 33554432;

        /// <summary>
        /// Creates instance of the <see cref="PdfTextBoxField"/> object.
        /// </summary>
        /// <param name="name">Name of the field.</param>
        public PdfTextBoxField(string name) : base(name)
        {
            CheckFieldNamePartValidity(name);
            Type = PdfFieldType.TextBox;
            FieldDictionary[PdfNames.FT] = PdfNames.Tx;
            FieldDictionary[PdfNames.Type] = PdfNames.Annot;
            FieldDictionary[PdfNames.Subtype] = PdfNames.Widget;
            FieldDictionary[PdfNames.Rect] = new PdfCosArray(new double[] { 0, 0, 1, 1 });
            FieldDictionary[PdfNames.F] = new PdfCosNumber(4); /* print flag */
            FieldDictionary[PdfNames.T] = new PdfCosString(name);
            var bs = new PdfCosDictionary();
            bs[PdfNames.S] = (PdfCosName) PdfNames.S;
            bs[PdfNames.W] = new PdfCosNumber(1);
            FieldDictionary[PdfNames.BS] = bs;

            // Scroll is set to true, which clears the do-not-scroll bit.
            Scroll = true;
            ReadOnly = false;

            // Runs after every dictionary key is set so the derived name sees the final
            // dictionary.
            ParentField = FieldDictionaryHelper.ExitDrive(FieldDictionary);
            InitializeField();

            // Widgets exists only after NavigateIcon, so the default font and color have to be set
            // after it.
            Widgets[0].Font = new PdfStandardFont(PdfStandardFontFace.Helvetica, 10);
            Widgets[0].TextColor = new PdfRgbColor(0, 0, 0);
        }

        internal PdfTextBoxField(string name, PdfCosDictionary dictionary, bool loadName) : base(name)
        {
            Type = PdfFieldType.TextBox;
            FieldDictionary = dictionary;
            if (loadName)
            {
                this.name = name;
                ParentField = FieldDictionaryHelper.ExitDrive(FieldDictionary);
            }
            InitializeField();
        }

        /// <summary>
        /// Gets or sets a value which represents the content of the text box field.
        /// </summary>
        public string Text
        {
            // Null when /V is absent.
            get { return FieldDictionary.GetKeyValueAsString("/V", null); }
            set { SetFieldValue(value); }
        }

        /// <summary>
        /// Gets or sets a value which determines whether the text box field value can contain multiple lines.
        /// </summary>
        public bool Multiline
        {
            get
            {
                int temp = FieldFlags;
                return (temp & MultilineFlag) == MultilineFlag;
            }
            set
            {
                int temp = FieldFlags;
                if (value)
                    temp |= MultilineFlag;
                else
                    temp &= ~MultilineFlag;
                FieldFlags = temp;
                // Multiline excludes password and comb, so turning it on clears both.
                if (Multiline)
                {
                    Password = false;
                    Comb = false;
                }
            }
        }

        /// <summary>
        /// Gets or sets a value which determines whether scrolling is allowed within the text box field.
        /// </summary>
        public bool Scroll
        {
            get
            {
                int temp = FieldFlags;
                // The flag is negative: a set bit means scrolling is off.
                return (temp & DoNotScrollFlag) != DoNotScrollFlag;
            }
            set
            {
                int temp = FieldFlags;
                if (value)
                    temp &= ~DoNotScrollFlag;
                else
                    temp |= DoNotScrollFlag;
                FieldFlags = temp;
            }
        }

        /// <summary>
        /// Gets or sets a value which determines whether spell-checking should or should not be enabled.
        /// </summary>
        public bool SpellCheck
        {
            get
            {
                int temp = FieldFlags;
                // The flag is negative: a set bit means spell-check is off.
                return (temp & DoNotSpellCheckFlag) != DoNotSpellCheckFlag;
            }
            set
            {
                int temp = FieldFlags;
                if (value)
                    temp &= ~DoNotSpellCheckFlag;
                else
                    temp |= DoNotSpellCheckFlag;
                FieldFlags = temp;
            }
        }

        /// <summary>
        /// Gets or sets a value which determines whether the text box field should display as password.
        /// </summary>
        public bool Password
        {
            get
            {
                int temp = FieldFlags;
                return (temp & PasswordFlag) == PasswordFlag;
            }
            set
            {
                int temp = FieldFlags;
                if (value)
                    temp |= PasswordFlag;
                else
                    temp &= ~PasswordFlag;
                FieldFlags = temp;
                // Password excludes multiline and comb.
                if (Password)
                {
                    Multiline = false;
                    Comb = false;
                }
            }
        }

        /// <summary>
        /// Gets or sets a value which determines whether the text box field is divided into equally spaced character positions.
        /// </summary>
        public bool Comb
        {
            get
            {
                int temp = FieldFlags;
                return (temp & CombFlag) == CombFlag;
            }
            set
            {
                int temp = FieldFlags;
                if (value)
                    temp |= CombFlag;
                else
                    temp &= ~CombFlag;
                FieldFlags = temp;
                // Comb excludes multiline and password.
                if (value)
                {
                    Multiline = false;
                    Password = false;
                }
            }
        }

        /// <summary>
        /// Gets or sets a value which determines whether the text box field should allows to select a file whose contents are then submitted as the value of the field.
        /// </summary>
        public bool FileSelect
        {
            get
            {
                int temp = FieldFlags;
                return (temp & FileSelectFlag) == FileSelectFlag;
            }
            set
            {
                int temp = FieldFlags;
                if (value)
                    temp |= FileSelectFlag;
                else
                    temp &= ~FileSelectFlag;
                FieldFlags = temp;
                // A file-select field cannot spell-check, must scroll, and cannot be password or
                // multiline.
                if (FileSelect)
                {
                    SpellCheck = false;
                    Scroll = true;
                    Password = false;
                    Multiline = false;
                }
            }
        }

        /// <summary>
        /// Gets or sets the default field value which is reset when a Reset action is performed in form data.
        /// </summary>
        public string DefaultValue
        {
            get { return FieldDictionary.GetKeyValueAsString("/DV", null); }
            set
            {
                if (value == null)
                {
                    FieldDictionary[PdfNames.DV] = null;
                    return;
                }
                FieldDictionary[PdfNames.DV] = new PdfCosString(value);
            }
        }

        internal bool DisposeActivator
        {
            get
            {
                int temp = FieldFlags;
                return (temp & RichTextFlag) == RichTextFlag;
            }
            set
            {
                int temp = FieldFlags;
                if (value)
                    temp |= RichTextFlag;
                else
                    temp &= ~RichTextFlag;
                FieldFlags = temp;
            }
        }

        /// <summary>
        /// Gets or sets a value which represents maximum number of characters.
        /// </summary>
        public int MaxLength
        {
            // A missing /MaxLen is read as 0.
            get { return FieldDictionary.GetKeyValueAsInteger("/MaxLen", 0); }
            set
            {
                // /MaxLen is written only when the value changes, so a field without the entry
                // stays without it when 0 is assigned.
                if (MaxLength != value)
                    FieldDictionary[PdfNames.MaxLen] = new PdfCosNumber(value);
            }
        }

        /// <summary>
        /// Sets value to be a field value (/V).
        /// </summary>
        /// <param name="value">Object to set</param>
        protected override void SetFieldValue(object value)
        {
            // This compares references, so an equal string in a different instance still rewrites
            // /V and redraws.
            if (value != Value)
            {
                if (value != null)
                    FieldDictionary[PdfNames.V] = new PdfCosString(value.ToString());
                else
                    FieldDictionary[PdfNames.V] = null;

                // Every widget is redrawn so all views show the new text.
                for (int i = 0; i < Widgets.Count; i++)
                {
                    Widgets[i].CreateAppearance();
                }
            }
        }

        internal override void ApplyFieldDetail(FDFFieldNode e)
        {
            // ReadOnly is lifted for the assignment and then restored.
            bool readonly1 = ReadOnly;
            ReadOnly = false;
            Value = e.Value;
            Text = e.Value;
            ReadOnly = readonly1;

            base.ApplyFieldDetail(e);

            // long.MaxValue means "not supplied"; when the first flag set is given, the second is
            // ignored.
            if (e.FieldFlags != long.MaxValue)
            {
                Multiline = ((e.FieldFlags & MultilineFlag) == MultilineFlag);
                Password = ((e.FieldFlags & PasswordFlag) == PasswordFlag);
                SpellCheck = ((e.FieldFlags & DoNotSpellCheckFlag) != DoNotSpellCheckFlag);
                Scroll = ((e.FieldFlags & DoNotScrollFlag) != DoNotScrollFlag);
                Comb = ((e.FieldFlags & CombFlag) == CombFlag);
                return;
            }
            else
                if (e.SetFieldFlags != long.MaxValue)
                {
                    Multiline = Multiline || ((e.SetFieldFlags & MultilineFlag) == MultilineFlag);
                    Password = Password || ((e.SetFieldFlags & PasswordFlag) == PasswordFlag);
                    SpellCheck = SpellCheck && ((e.SetFieldFlags & DoNotSpellCheckFlag) != DoNotSpellCheckFlag);
                    Scroll = Scroll && ((e.SetFieldFlags & DoNotScrollFlag) != DoNotScrollFlag);
                    Comb = Comb || ((e.SetFieldFlags & CombFlag) == CombFlag);
                }
            // A bit given in the clear mask clears its flag; the flags of the other bits are kept.
            if (e.ClearFieldFlags != long.MaxValue)
            {
                Multiline = Multiline && ((e.ClearFieldFlags & MultilineFlag) != MultilineFlag);
                Password = Password && ((e.ClearFieldFlags & PasswordFlag) != PasswordFlag);
                SpellCheck = SpellCheck || ((e.ClearFieldFlags & DoNotSpellCheckFlag) == DoNotSpellCheckFlag);
                Scroll = Scroll || ((e.ClearFieldFlags & DoNotScrollFlag) == DoNotScrollFlag);
                Comb = Comb && ((e.ClearFieldFlags & CombFlag) != CombFlag);
            }
        }

        internal override void ApplyFieldData(XfdfField e)
        {
            // Same as above: ReadOnly is lifted only for the assignment.
            bool readonly1 = ReadOnly;
            ReadOnly = false;
            Value = e.Value;
            Text = e.Value;
            ReadOnly = readonly1;
        }
    }
}
