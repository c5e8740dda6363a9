namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents a color that paints with the pattern of its Pattern colorspace.
    /// </summary>
    public class PdfPatternColor : PdfColor
    {
        /// <summary>
        /// Initializes a new instance of the PdfPatternColor class.
        /// </summary>
        public PdfPatternColor(PdfPatternColorSpace colorSpace)
            : base(colorSpace)
        {
        }

        /// <summary>
        /// A pattern color has no components.
        /// </summary>
        internal override int GetComponents(double[] values, int offset)
        {
            return 0;
        }

        public override PdfColor Copy()
        {
            return new PdfPatternColor(this.ColorSpace as PdfPatternColorSpace);
        }
    }
}
