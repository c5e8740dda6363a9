/*
 * Four public fraction display choices, implicitly valued 0 through 3.
 */
namespace Mivoza.Pdf.Spatial
{
    public enum PdfFractionDisplay
    {
        Decimal,
        Fraction,
        Round,
        Truncate
    }
}
