using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using System.Collections.Generic;

namespace Mivoza.Pdf.Actions
{
    /// <summary>
    /// Represents an action that resets specified form fields to their default values.
    /// </summary>
    public class PdfResetFormAction : PdfAction
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="PdfResetFormAction"/> class.
        /// </summary>
        public PdfResetFormAction()
        {
            this.CosAction[PdfNames.S] = PdfNames.ResetForm;
            this.fields = new List<string>();
        }
        internal PdfResetFormAction(PdfCosDictionary cosAction)
            : base(cosAction)
        {
            this.fields = new List<string>();

            // Only string entries are read; any other entry in /Fields is skipped.
            PdfCosArray fieldsArray = cosAction.GetKeyValueAsArray("/Fields", null);
            if (fieldsArray != null)
            {
                for (int i = 0; i < fieldsArray.Length; i++)
                {
                    PdfCosString fieldName = fieldsArray.GetElement(i) as PdfCosString;
                    if (fieldName != null)
                    {
                        fields.Add(fieldName.Value);
                    }
                }
            }
        }

        protected List<string> fields;
        /// <summary>
        /// Gets or sets the list of field names.
        /// Field names that exist in the document but are not included in the list are not reset.
        /// Field names in the list which can not be found in the document are ignored.
        /// <para>This property is an array of strings. It includes the set of field names that is either included or excluded, depending on the value of the <see cref="PdfResetFormAction.ResetFields"/> property.</para>
        /// <para>The default value is: null.</para>
        /// </summary>
        public List<string> Fields
        {
            get { return fields; }
            set
            {
                // Clearing removes /Fields from the dictionary, but the list returned by the
                // getter keeps its last value.
                if (value == null)
                {
                    this.CosAction[PdfNames.Fields] = null;
                }
                else
                {
                    fields = value;
                    PdfCosArray fieldNames = this.CosAction[PdfNames.Fields] as PdfCosArray;
                    if (fieldNames == null)
                    {
                        fieldNames = new PdfCosArray();
                        this.CosAction[PdfNames.Fields] = fieldNames;
                    }
                    // The array is rebuilt from the list here; later edits to the list are not
                    // written back.
                    fieldNames.Clear();
                    for (int i = 0; i < fields.Count; i++)
                    {
                        PdfCosString fieldName = new PdfCosString(fields[i]);
                        fieldNames.Add(fieldName);
                    }
                }
            }
        }
        /// <summary>
        /// Gets or sets a value indicating whether name of fields can be included or excluded. 
        /// <para>If 1, exclude the listed fields from being reset; otherwise include.</para>
        /// <para>The default value is true.</para>
        /// </summary>
        public bool ResetFields
        {
            get
            {
                int bitFlags = this.CosAction.GetKeyValueAsInteger("/Flags", 0);
                // Bit 1 of /Flags means exclude. For example /Flags 1 gives false and /Flags 0
                // gives true.
                return !((bitFlags & 1) == 1);
            }
            set
            {
                int fExclude = (value == true)?0:1;
                // This overwrites the whole /Flags value, so any other flag bits are cleared.
                this.CosAction[PdfNames.Flags] = new PdfCosNumber(fExclude);
            }
        }
    }
}
