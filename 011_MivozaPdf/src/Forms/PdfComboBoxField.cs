/*
 * Builds and updates a choice form field whose dictionary is marked as a combo box. The public
 * constructor writes a fresh field dictionary that also carries widget annotation entries, then
 * gives the first widget a 10-point Helvetica font and black text. The internal constructor wraps
 * a dictionary read from a document, makes sure it has an /Opt array, and loads the options and
 * selection through PdfListField.PopulateField. Editable and EnableSpellCheck read and write
 * single bits of FieldFlags, and ApplyFieldDetail copies an FDF node's value and flag sets onto
 * the field.
 */
using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Forms
{
    public class PdfComboBoxField : PdfListField
    {
        public PdfComboBoxField(string name)
            : base(name)
        {
            CheckFieldNamePartValidity(name);

            Type = PdfFieldType.ComboBox;

            CheckFieldNamePartValidity(name);

            Type = PdfFieldType.ComboBox;

            FieldDictionary[PdfNames.FT] = PdfNames.Ch;
            // /Ff starts at 131072, so a new field has no other option bits set in its dictionary.
            FieldDictionary[PdfNames.Ff] = new PdfCosNumber(131072);
            // The field dictionary also holds the widget annotation entries (/Type /Annot,
            // /Subtype /Widget and a 1-by-1 /Rect at the origin).
            FieldDictionary[PdfNames.Type] = PdfNames.Annot;
            FieldDictionary[PdfNames.Subtype] = PdfNames.Widget;
            FieldDictionary[PdfNames.Rect] = new PdfCosArray(new double[] { 0, 0, 1, 1 });
            FieldDictionary[PdfNames.F] = new PdfCosNumber(4);
            FieldDictionary[PdfNames.T] = new PdfCosString(name);
            // An empty /Opt array is written so the dictionary always has one, as the internal
            // constructor also ensures for loaded fields.
            FieldDictionary[PdfNames.Opt] = new PdfCosArray();

            PdfCosDictionary borderStyle = new PdfCosDictionary();
            borderStyle[PdfNames.S] = PdfNames.S;
            borderStyle[PdfNames.W] = new PdfCosNumber(1);
            FieldDictionary[PdfNames.BS] = borderStyle;

            ParentField = FieldDictionaryHelper.ExitDrive(FieldDictionary);

            InitializeField();

            // These lines index Widgets[0], so they rely on InitializeField having created at
            // least one widget.
            Widgets[0].Font = new PdfStandardFont(PdfStandardFontFace.Helvetica, 10);
            Widgets[0].TextColor = new PdfRgbColor(0, 0, 0);
        }

        internal PdfComboBoxField(string fieldName, PdfCosDictionary dictionary, bool assignName)
            : base(fieldName)
        {
            Type = PdfFieldType.ComboBox;

            // A loaded dictionary may lack /Opt or hold something other than an array there; in
            // both cases the cast gives null and a new empty array replaces it, so PopulateField
            // always finds an array.
            PdfCosArray options = dictionary[PdfNames.Opt] as PdfCosArray;

            if (options == null)
            {
                options = new PdfCosArray();
                dictionary[PdfNames.Opt] = options;
            }

            // The dictionary must be stored before PopulateField, which reads /V, /Opt and the
            // flags from FieldDictionary.
            FieldDictionary = dictionary;

            // Only when assignName is set does the field take fieldName as its name and resolve
            // ParentField; otherwise neither is touched here.
            if (assignName)
            {
                name = fieldName;
                ParentField = FieldDictionaryHelper.ExitDrive(FieldDictionary);
            }

            InitializeField();

            PopulateField();
        }

        public bool Editable
        {
            get
            {
                int flags = FieldFlags;
                // Tests the 262144 bit; with FieldFlags 786432 (262144 + 524288) it returns true.
                return (flags & 262144) == 262144;
            }
            set
            {
                int flags = FieldFlags;

                if (value)
                {
                    flags |= 262144;
                }
                else
                {
                    // -262145 is the complement of 262144, so only that bit is cleared: 786432 &
                    // -262145 = 524288.
                    flags &= -262145;
                }

                FieldFlags = flags;
                // edit is the copy of this flag that the AttachPane setter checks before keeping a
                // value not in Items, so it is refreshed from the flag just written.
                edit = Editable;

            }
        }


        public bool EnableSpellCheck
        {
            get
            {
                int flags = FieldFlags;
                // The bit is stored inverted: a set 4194304 bit means spell checking is off, so
                // the property is true when the bit is clear.
                return !((flags & 4194304) == 4194304);
            }
            set
            {
                int flags = FieldFlags;

                if (value)
                {
                    // Turning spell check on clears the bit, and turning it off sets it.
                    flags &= -4194305;
                }
                else
                {
                    flags |= 4194304;
                }

                FieldFlags = flags;
            }
        }

        internal override void ApplyFieldDetail(FDFFieldNode process)
        {
            // The AttachPane setter ignores every value while ReadOnly is true, so the flag is
            // lifted for the assignment and restored right after.
            bool readOnly = ReadOnly;
            ReadOnly = false;
            AttachPane = process.Value;
            ReadOnly = readOnly;

            base.ApplyFieldDetail(process);

            // long.MaxValue means "not given". Each branch reads the flag set that it tests.
            if (process.FieldFlags != long.MaxValue)
            {
                // A full flag set decides all four options from its bits: FieldFlags 262144 alone
                // makes Editable true, Sort and CommitOnSelectionChange false, and
                // EnableSpellCheck true.
                Editable = (process.FieldFlags & 262144L) == 262144L;
                Sort = (process.FieldFlags & 524288L) == 524288L;
                EnableSpellCheck = !((process.FieldFlags & 4194304L) == 4194304L);
                CommitOnSelectionChange = (process.FieldFlags & 67108864L) == 67108864L;
                // Returning here skips the clear-mask branch below.
                return;
            }
            else if (process.SetFieldFlags != long.MaxValue)
            {
                // Set bits only turn options on, or spell check off; for example SetFieldFlags
                // 524288 turns Sort on and leaves the other three as they were.
                Editable = Editable || (process.SetFieldFlags & 262144L) == 262144L;
                Sort = Sort || (process.SetFieldFlags & 524288L) == 524288L;
                EnableSpellCheck = EnableSpellCheck && !((process.SetFieldFlags & 4194304L) == 4194304L);
                CommitOnSelectionChange = CommitOnSelectionChange || (process.SetFieldFlags & 67108864L) == 67108864L;
            }

            if (process.ClearFieldFlags != long.MaxValue)
            {
                // Each bit given here clears its flag; the flags of the other bits are kept.
                Editable = Editable && !((process.ClearFieldFlags & 262144L) == 262144L);
                Sort = Sort && !((process.ClearFieldFlags & 524288L) == 524288L);
                // A ClearFieldFlags bit of 4194304 turns spell check back on, since that bit is
                // stored inverted.
                EnableSpellCheck = EnableSpellCheck || (process.ClearFieldFlags & 4194304L) == 4194304L;
                CommitOnSelectionChange = CommitOnSelectionChange && !((process.ClearFieldFlags & 67108864L) == 67108864L);
            }
        }
    }
}
