using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Actions
{
    /// <summary>
    /// Represents an action that hides or shows form fields.
    /// </summary>
    public class PdfHideAction : PdfAction
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="PdfHideAction"/> class.
        /// </summary>
        public PdfHideAction()
        {
            this.CosAction[PdfNames.S] = PdfNames.Hide;
        }
        internal PdfHideAction(PdfCosDictionary cosAction)
            : base(cosAction)
        {
        }
        /// <summary>
        /// Gets or sets the name of a field.
        /// </summary>
        public string FieldName
        {
            // Returns the empty string when /T is absent.
            get { return this.CosAction.GetKeyValueAsString("/T", ""); }
            // A null value still writes a string entry; nothing here removes /T.
            set { this.CosAction[PdfNames.T] = new PdfCosString(value); }
        }
        /// <summary>
        /// Gets or sets a value indicating whether the matching fields are hidden when the action is performed.
        /// <para>True to hide the matching fields; false to visible.</para>
        /// </summary>
        public bool Hide
        {
            // /H defaults to true, so a missing entry means the fields are hidden.
            get { return this.CosAction.GetKeyValueAsBool("/H", true); }
            set { this.CosAction[PdfNames.H] = new PdfCosBoolean(value); }
        }
    }
}
