#region

using System;
using System.Collections.Generic;
using Mivoza.Pdf.Annotations;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.DigitalSignatures;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.Text;
using Mivoza.Pdf.Pcl;

#endregion

namespace Mivoza.Pdf.Forms
{
    /// <summary>
    /// Represents interactive form field which holds digital signature.
    /// </summary>
    public class PdfSignatureField : PdfField
    {
        /// <summary>
        /// Kept in step with the /V entry of the field dictionary by the Signature setter.
        /// </summary>
        private PdfDigitalSignature signature;
        /// <summary>
        /// Kept in step with the /Lock entry by the LockFieldAction setter.
        /// </summary>
        private PdfSignatureLockFieldAction sfLock;

        /// <summary>
        /// Creates instance of the <see cref="PdfSignatureField"/>.
        /// </summary>
        /// <param name="name">Name of the field – String type.</param>
        public PdfSignatureField(string name) : base(name)
        {
            CheckFieldNamePartValidity(name);
            Type = PdfFieldType.Signature;
            // /Sig is the field type that marks this field as a signature field.
            FieldDictionary[PdfNames.FT] = PdfNames.Sig;
            FieldDictionary[PdfNames.T] = new PdfCosString(name);
            FieldDictionary[PdfNames.Type] = PdfNames.Annot;
            FieldDictionary[PdfNames.Subtype] = PdfNames.Widget;
            FieldDictionary[PdfNames.Rect] = new PdfCosArray(new double[] { 0, 0, 1, 1 });
            // The value 4 sets the print bit of the annotation flags.
            FieldDictionary[PdfNames.F] = new PdfCosNumber(4); /* print flag */
            var bs = new PdfCosDictionary();
            // A solid border, 1 unit wide, by default.
            bs[PdfNames.S] = (PdfCosName) PdfNames.S;
            bs[PdfNames.W] = new PdfCosNumber(1);
            FieldDictionary[PdfNames.BS] = bs;
            // The field and widget share one dictionary, so this must run after every key above is
            // set.
            ParentField = FieldDictionaryHelper.ExitDrive(FieldDictionary);
            InitializeField();
        }

        /// <summary>
        /// Loading path: the existing dictionary is adopted as-is and only /Lock and /V are read
        /// back into objects.
        /// </summary>
        internal PdfSignatureField(string name, PdfCosDictionary dictionary, bool loadName) : base(name)
        {
            Type = PdfFieldType.Signature;
            FieldDictionary = dictionary;

            // A missing or non-dictionary /Lock leaves the lock action null.
            var lock_dictionary = FieldDictionary[PdfNames.Lock] as PdfCosDictionary;
            if (lock_dictionary != null)
                sfLock = new PdfSignatureLockFieldAction(lock_dictionary);

            // The name is recomputed from the dictionary only when the caller asks for it.
            if (loadName)
            {
                ParentField = FieldDictionaryHelper.ExitDrive(FieldDictionary);
            }

            // A /V that is not a dictionary leaves the field unsigned.
            var dictionary1 = FieldDictionary[PdfNames.V] as PdfCosDictionary;
            if (dictionary1 != null)
                signature = new PdfDigitalSignature(dictionary1);

            InitializeField();
        }

        /// <summary>
        /// Gets or sets digital signature which belongs to this field. 
        /// </summary>
        public PdfDigitalSignature Signature
        {
            get { return signature; }
            set
            {
                // Setting null removes /V, and the appearance is rebuilt to match.
                signature = value;
                if (signature == null)
                    FieldDictionary[PdfNames.V] = null;
                else
                    FieldDictionary[PdfNames.V] = signature.ClearControl;
                // Keeps the visible stamp in sync with the signature; a null signature clears the
                // appearance.
                CreateAppearance();
            }
        }

        /// <summary>
        /// Gets or sets auxiliary dictionary, which specifies a set of fields to lock when the document is digitally signed.
        /// </summary>
        public PdfSignatureLockFieldAction LockFieldAction
        {
            get { return sfLock; }
            set
            {
                sfLock = value;
                // Setting null removes /Lock from the dictionary entirely.
                if (sfLock == null)
                    FieldDictionary[PdfNames.Lock] = null;
                else
                    FieldDictionary[PdfNames.Lock] = sfLock.DisableActivator;
            }
        }

        /// <summary>
        /// Creates the appearance of the field.
        /// </summary>
        protected internal override void CreateAppearance()
        {
            // Only the first widget is used; the cast gives null if it is not a signature widget.
            var widget = Widgets[0] as PdfSignatureWidget;
            if (signature == null)
            {
                // An unsigned field has no normal appearance.
                widget.NormalAppearance = null;
                return;
            }

            widget.CreateAppearance();
        }
    }

    /// <summary>
    /// Contains methods and properties for disabling alterations to specified fields in document if signature present.
    /// </summary>
    public class PdfSignatureLockFieldAction
    {
        /// <summary>
        /// Shared with the field's /Lock entry, so edits here show up in the field dictionary.
        /// </summary>
        private readonly PdfCosDictionary dictionary;

        /// <summary>
        /// Creates instance of the <see cref="PdfSignatureLockFieldAction"/>.
        /// </summary>
        public PdfSignatureLockFieldAction() : this(new PdfCosDictionaryContainer())
        {
            // A new lock action locks all fields by default.
            dictionary[PdfNames.Type] = PdfNames.SigFieldLock;
            dictionary[PdfNames.Action] = PdfNames.All;
        }

        internal PdfSignatureLockFieldAction(PdfCosDictionary dictionary)
        {
            this.dictionary = dictionary;
        }

        internal PdfCosDictionary DisableActivator
        {
            get { return dictionary; }
        }

        /// <summary>
        /// Gets or sets type of the action atrribute. Defines which fields should be locked.
        /// </summary>
        public PdfSignatureLockType SignatureLockType
        {
            get
            {
                var sfLockType = PdfSignatureLockType.All;
                // A missing /Action is read as /All.
                string action = dictionary.GetKeyValueAsString("/Action", "/All");
                // Unknown action names also map to All.
                if (action == "/All")
                    sfLockType = PdfSignatureLockType.All;
                else if (action == "/Exclude")
                    sfLockType = PdfSignatureLockType.Exclude;
                else if (action == "/Include")
                    sfLockType = PdfSignatureLockType.Include;
                return sfLockType;
            }
            // The enum name becomes the PDF name, for example Exclude becomes /Exclude; this only
            // works while enum names match the PDF action names.
            set { dictionary[PdfNames.Action] = new PdfCosName("/" + value); }
        }

        /// <summary>
        /// Gets or sets the field names.
        /// </summary>
        public string[] Fields
        {
            get
            {
                // An absent /Fields array gives an empty array, not null.
                var fields = new List<string>();
                var arr = dictionary[PdfNames.Fields] as PdfCosArray;
                if (arr != null)
                    for (int i = 0; i < arr.Length; i++)
                        fields.Add(arr.GetElementAsString(i));
                return fields.ToArray();
            }
            set
            {
                // A null value removes /Fields; an empty array keeps an empty /Fields entry.
                if (value == null)
                {
                    dictionary[PdfNames.Fields] = null;
                    return;
                }
                var fields = new PdfCosArray();

                foreach (string s in value)
                    fields.Add(new PdfCosString(s));
                dictionary[PdfNames.Fields] = fields;
            }
        }
    }
}
