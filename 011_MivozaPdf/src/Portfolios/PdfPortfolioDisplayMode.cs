/*
 * Three public portfolio display modes, implicitly valued 0, 1 and 2.
 */
namespace Mivoza.Pdf.Portfolios
{
    public enum PdfPortfolioDisplayMode
    {
        Details,
        Tile,
        Hidden
    }
}
