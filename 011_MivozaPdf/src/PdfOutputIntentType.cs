namespace Mivoza.Pdf
{
    /// <summary>
    /// Represents an output intent type.
    /// </summary>
    public enum PdfOutputIntentType
    {
        /// <summary>
        /// Pdf/X standard.
        /// </summary>
        PdfX,

        /// <summary>
        /// Pdf/A-1 standard.
        /// </summary>
        PdfA1,

        /// <summary>
        /// Unknown standard.
        /// </summary>
        Unknown
    }
}
