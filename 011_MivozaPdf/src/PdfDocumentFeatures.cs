namespace Mivoza.Pdf
{
    /// <summary>
    /// Represents PDF document features, that can be enabled or disabled.
    /// </summary>
    public class PdfDocumentFeatures
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="PdfDocumentFeatures"/> class.
        /// </summary>
        public PdfDocumentFeatures()
        {
            // These two match the field defaults already. They are written out so the public
            // constructor states both internal flags explicitly.
            formatCondition = false;
            closeDialog = false;
            // Pages is the only part switched on by default. Graphics, annotations, outline, form
            // fields, JavaScript fragments, attachments and named destinations stay at the C#
            // default of false until set.
            enablePages = true;
        }

        /// <summary>
        /// Sets every flag, including the internal FormatCondition and CloseDialog, to the same
        /// value, so one call yields an all-on or all-off set. Unlike the public constructor, pages
        /// follow the argument too, so passing false leaves pages disabled.
        /// </summary>
        internal PdfDocumentFeatures(bool enabled)
        {
            enableDocumentOutline = enabled;
            enableDocumentFormFields = enabled;
            enableDocumentJavaScriptFragments = enabled;
            enableDocumentFileAttachments = enabled;
            enableDocumentNamedDestinations = enabled;
            formatCondition = enabled;
            closeDialog = enabled;
            enablePageGraphics = enabled;
            enablePageAnnotations = enabled;
            this.enablePages = enabled;
        }

        /// <summary>
        /// Gets or sets a value that determines whether access to document pages is enabled.
        /// </summary>
        public bool EnablePages
        {
            get { return enablePages; }
            // No validation or coupling to other flags. Disabling pages here leaves
            // EnablePageGraphics and EnablePageAnnotations as they are, and this class does not
            // reconcile them.
            set { enablePages = value; }
        }

        /// <summary>
        /// Gets or sets a value that determines whether access to page graphics is enabled.
        /// </summary>
        public bool EnablePageGraphics
        {
            get { return enablePageGraphics; }
            set { enablePageGraphics = value; }
        }

        /// <summary>
        /// Gets or sets a value that determines whether page annotation access is enabled.
        /// </summary>
        public bool EnablePageAnnotations
        {
            get { return enablePageAnnotations; }
            set { enablePageAnnotations = value; }
        }

        /// <summary>
        /// Gets or sets a value that determines whether the document outline access is enabled.
        /// </summary>
        public bool EnableDocumentOutline
        {
            get { return enableDocumentOutline; }
            set { enableDocumentOutline = value; }
        }

        /// <summary>
        /// Gets or sets a value that determines whether document form fields access is enabled.
        /// </summary>
        public bool EnableDocumentFormFields
        {
            get { return enableDocumentFormFields; }
            set { enableDocumentFormFields = value; }
        }

        /// <summary>
        /// Gets or sets a value that determines whether access to document JavaScript fragment names tree is enabled.
        /// </summary>
        public bool EnableDocumentJavaScriptFragments
        {
            get { return enableDocumentJavaScriptFragments; }
            set { enableDocumentJavaScriptFragments = value; }
        }

        /// <summary>
        /// Gets or sets a value that determines whether access to document file attachments is enabled.
        /// </summary>
        public bool EnableDocumentFileAttachments
        {
            get { return enableDocumentFileAttachments; }
            set { enableDocumentFileAttachments = value; }
        }

        /// <summary>
        /// Gets or sets a value that determines whether access to document named destinations is enabled.
        /// </summary>
        public bool EnableDocumentNamedDestinations
        {
            get { return enableDocumentNamedDestinations; }
            set { enableDocumentNamedDestinations = value; }
        }

        /// <summary>
        /// Not public, so callers outside the assembly can only reach this flag through the
        /// internal constructor's shared value or the public constructor's false.
        /// </summary>
        internal bool FormatCondition
        {
            get { return formatCondition; }
            set { formatCondition = value; }
        }

        internal bool CloseDialog
        {
            get { return closeDialog; }
            set { closeDialog = value; }
        }

        #region Private Fields

        /// <summary>
        /// Plain fields with no locking. An instance changed from several threads at once gives no
        /// ordering guarantee between flags.
        /// </summary>
        private bool enablePages;

        private bool enablePageGraphics;

        private bool enablePageAnnotations;

        private bool enableDocumentOutline;

        private bool enableDocumentFormFields;

        private bool enableDocumentJavaScriptFragments;

        private bool enableDocumentFileAttachments;

        private bool enableDocumentNamedDestinations;

        private bool formatCondition;

        private bool closeDialog;

        #endregion
    }
}
