using System;
using System.Collections.Generic;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Actions
{
    /// <summary>
    /// Represents a submit form action
    /// </summary>
    public class PdfSubmitFormAction: PdfAction
    {
        /// <summary>
        /// Field names read from or written to the action's /Fields array. The constructor taking a
        /// dictionary fills this from that array.
        /// </summary>
        protected List<string> fields;

        /// <summary>
        /// Creates new instance of PdfSubmitFormAction
        /// </summary>
        public PdfSubmitFormAction()
        {
            // The /S entry marks the dictionary as a submit-form action. The setters below assume
            // the type is already set.
            CosAction[PdfNames.S] = PdfNames.SubmitForm;
            fields = new List<string>();
            // False sets flag bit 1, so a new action starts with /Flags = 1 (exclude mode), with
            // all format bits cleared.
            SubmitFields = false;
            DataFormat = PdfSubmitDataFormat.FDF;
        }

        internal PdfSubmitFormAction(PdfCosDictionary cosAction): base (cosAction)
        {
            fields = new List<string>();

            // Entries of /Fields that are not strings are skipped, so the list can be shorter than
            // the array.
            PdfCosArray cosFields = cosAction.GetKeyValueAsArray("/Fields", null) as PdfCosArray;

            if (cosFields != null)
            {
                for (int i = 0; i < cosFields.Length; i++)
                {
                    PdfCosString cosField = cosFields.GetElement(i) as PdfCosString;

                    if (cosField != null)
                    {
                        fields.Add(cosField.Value);
                    }
                }
            }
        }

        /// <summary>
        /// Gets or sets the URL
        /// </summary>
        public string Url
        {
            get
            {
                string url = "";

                // /F may be a file specification dictionary or a plain value on the action. Both
                // forms are read, and an empty string is returned when neither is present.
                PdfCosDictionary cosFileSpecification = CosAction[PdfNames.F] as PdfCosDictionary;

                if (cosFileSpecification != null)
                {
                    url = cosFileSpecification.GetKeyValueAsString("/F", "");
                }
                else
                {
                    url = CosAction.GetKeyValueAsString("/F", "");
                }

                return url;
            }
            set
            {
                // If /F already exists as a dictionary, only its inner /F is replaced, so its
                // other entries are kept.
                PdfCosDictionary cosFileSpecification = CosAction[PdfNames.F] as PdfCosDictionary;

                if (cosFileSpecification == null)
                {
                    cosFileSpecification = new PdfCosDictionary();
                    cosFileSpecification[PdfNames.FS] = PdfNames.URL;
                    CosAction[PdfNames.F] = cosFileSpecification;
                }

                cosFileSpecification[PdfNames.F] = new PdfCosString(value);
            }
        }

        /// <summary>
        /// Gets or sets data format
        /// </summary>
        public PdfSubmitDataFormat DataFormat
        {
            get
            {
                PdfSubmitDataFormat format = PdfSubmitDataFormat.FDF;

                // Only one format is reported even if several bits are set. The checks run in the
                // order 256 (Pdf), 32 (XFDF), 4 (HTML), and FDF is the result when none is set.
                int formatFlags = CosAction.GetKeyValueAsInteger("/Flags", 0);
                if ((formatFlags & 256) == 256)
                {
                    format = PdfSubmitDataFormat.Pdf;
                }
                else if ((formatFlags & 32) == 32)
                {
                    format = PdfSubmitDataFormat.XFDF;
                }
                else if ((formatFlags & 4) == 4)
                {
                    format = PdfSubmitDataFormat.HTML;
                }
                else
                {
                    format = PdfSubmitDataFormat.FDF;
                }

                return format;
            }
            set
            {
                // Each case clears the other two format bits, so at most one of 4, 32 and 256
                // stays set. Every other flag bit is preserved.
                int formatFlags = CosAction.GetKeyValueAsInteger("/Flags", 0);

                switch (value)
                {
                    case PdfSubmitDataFormat.FDF:
                        formatFlags = formatFlags & ~4; //clear flags
                        formatFlags = formatFlags & ~32;
                        formatFlags = formatFlags & ~256;
                        break;
                    case PdfSubmitDataFormat.HTML:
                        formatFlags = formatFlags | 4; //set canonical format
                        formatFlags = formatFlags & ~32; //clear xfdf or pdf
                        formatFlags = formatFlags & ~256;
                        break;
                    case PdfSubmitDataFormat.Pdf:
                        formatFlags = formatFlags & ~4; //clear flags
                        formatFlags = formatFlags & ~32;
                        formatFlags = formatFlags | 256;
                        break;
                    case PdfSubmitDataFormat.XFDF:
                        formatFlags = formatFlags & ~4; //clear flags
                        formatFlags = formatFlags | 32;
                        formatFlags = formatFlags & ~256;
                        break;
                }

                CosAction[PdfNames.Flags] = new PdfCosNumber(formatFlags);
            }
        }

        /// <summary>
        /// Gets or sets the list of fields code names to include in action
        /// </summary>
        public List<string> Fields
        {
            get
            {
                return this.fields;
            }
            set
            {
                // A null value removes /Fields but leaves the cached list untouched, so the getter
                // still returns the old list.
                if (value == null)
                {
                    this.CosAction[PdfNames.Fields] = null;
                    return;
                }

                this.fields = value;

                // The new names are copied into the /Fields array. If the dictionary has no
                // array, a new one is created first.
                PdfCosArray cosFields = CosAction[PdfNames.Fields] as PdfCosArray;

                if (cosFields == null)
                {
                    cosFields = new PdfCosArray();
                    CosAction[PdfNames.Fields] = cosFields;
                }

                if (cosFields != null)
                {
                    cosFields.Clear();

                    for (int i = 0; i < fields.Count; i++)
                    {
                        PdfCosString cosField = new PdfCosString(fields[i]);
                        cosFields.Add(cosField);
                    }
                }
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether fields are being submited.
        /// </summary>
        public bool SubmitFields
        {
            get
            {
                int flags = CosAction.GetKeyValueAsInteger("/Flags", 0);

                // Bit 1 is the exclude flag, so the result is inverted: a cleared bit means the
                // listed fields are submitted.
                return (flags & 1) != 1;
            }
            set
            {
                int flags = CosAction.GetKeyValueAsInteger("/Flags", 0);

                if (value)
                {
                    // The mask 65534 clears bit 1 but also drops every bit above 16. For example,
                    // 8193 becomes 0, which loses EmbedForm (8192).
                    flags = flags & 65534;
                }
                else
                {
                    flags = flags | 1;
                }

                CosAction[PdfNames.Flags] = new PdfCosNumber(flags);
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether fields with no assigned value are included in the submission.
        /// </summary>
        public bool IncludeNoValueFields
        {
            get
            {
                int flags = CosAction.GetKeyValueAsInteger("/Flags", 0);

                //default is false
                return (flags & 2) == 2;
            }
            set
            {
                int flags = CosAction.GetKeyValueAsInteger("/Flags", 0);

                if (value)
                {
                    flags = flags | 2;
                }
                else
                {
                    // The bit properties below all follow one pattern: read /Flags with 0 as the
                    // default, change a single bit, and write the whole number back.
                    flags = flags & ~2;
                }

                CosAction[PdfNames.Flags] = new PdfCosNumber(flags);
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether HTTP GET method is used instead of post.
        /// </summary>
        /// <remarks>
        /// HTTP GET is used only if the data format type is FDF.
        /// </remarks>
        public bool UseHttpGet
        {
            get
            {
                int flags = CosAction.GetKeyValueAsInteger("/Flags", 0);

                //default is false
                return (flags & 8) == 8;
            }
            set
            {
                int flags = CosAction.GetKeyValueAsInteger("/Flags", 0);

                if (value)
                {
                    flags = flags | 8;
                }
                else
                {
                    flags = flags & ~8;
                }

                CosAction[PdfNames.Flags] = new PdfCosNumber(flags);
            }
        }

        /// <summary>
        /// Gets or set a value indicating whether the horizontal and vertical coordinates of the mouse click that caused the submit action should be included in the submitted data.
        /// </summary>
        public bool SubmitCoordinates
        {
            get
            {
                int flags = CosAction.GetKeyValueAsInteger("/Flags", 0);

                //default is false
                return (flags & 16) == 16;
            }
            set
            {
                int flags = CosAction.GetKeyValueAsInteger("/Flags", 0);

                if (value)
                {
                    flags = flags | 16;
                }
                else
                {
                    flags = flags & ~16;
                }

                CosAction[PdfNames.Flags] = new PdfCosNumber(flags);
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether incremental updates to the underlying XFDF document preserved when XFDF format is used.
        /// </summary>
        /// <remarks>
        /// Updates to the XFDF preserved only if both DataFormat and IncludeAppendSaves are set to PdfSubmitDataFormat.XFDF and True.
        /// </remarks>
        public bool IncludeAppendSaves
        {
            get
            {
                int flags = CosAction.GetKeyValueAsInteger("/Flags", 0);

                //default is false
                return (flags & 64) == 64;
            }
            set
            {
                int flags = CosAction.GetKeyValueAsInteger("/Flags", 0);

                if (value)
                {
                    flags = flags | 64;
                }
                else
                {
                    flags = flags & ~64;
                }

                CosAction[PdfNames.Flags] = new PdfCosNumber(flags);
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether annotations are included when XFDF format is used.
        /// </summary>
        public bool IncludeAnnotations
        {
            get
            {
                int flags = CosAction.GetKeyValueAsInteger("/Flags", 0);

                //default is false
                return (flags & 128) == 128;
            }
            set
            {
                int flags = CosAction.GetKeyValueAsInteger("/Flags", 0);

                if (value)
                {
                    flags = flags | 128;
                }
                else
                {
                    flags = flags & ~128;
                }

                CosAction[PdfNames.Flags] = new PdfCosNumber(flags);
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether date values are converted to the  standard format.
        /// </summary>
        /// <remarks>
        /// The PDF date format is described in XFDF documentation. When this flag is not set, it's   assumed that fields contain dates and they are already in PDF date format.
        /// </remarks>
        public bool UseCanonicalDateTimeFormat
        {
            get
            {
                int flags = CosAction.GetKeyValueAsInteger("/Flags", 0);

                //default is false
                return (flags & 512) == 512;
            }
            set
            {
                int flags = CosAction.GetKeyValueAsInteger("/Flags", 0);

                if (value)
                {
                    flags = flags | 512;
                }
                else
                {
                    flags = flags & ~512;
                }

                CosAction[PdfNames.Flags] = new PdfCosNumber(flags);
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether non user annotations should be excluded when HTML format is used.
        /// </summary>
        public bool ExcludeNonUserAnnotations
        {
            get
            {
                int flags = CosAction.GetKeyValueAsInteger("/Flags", 0);

                //default is false
                return (flags & 1024) == 1024;
            }
            set
            {
                int flags = CosAction.GetKeyValueAsInteger("/Flags", 0);

                if (value)
                {
                    flags = flags | 1024;
                }
                else
                {
                    flags = flags & ~1024;
                }

                CosAction[PdfNames.Flags] = new PdfCosNumber(flags);
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the entire file is embedded in the form.
        /// </summary>
        public bool EmbedForm
        {
            get
            {
                int flags = CosAction.GetKeyValueAsInteger("/Flags", 0);

                //default is false
                return (flags & 8192) == 8192;
            }
            set
            {
                int flags = CosAction.GetKeyValueAsInteger("/Flags", 0);

                if (value)
                {
                    flags = flags | 8192;
                }
                else
                {
                    flags = flags & ~8192;
                }

                CosAction[PdfNames.Flags] = new PdfCosNumber(flags);
            }
        }
    }
}
