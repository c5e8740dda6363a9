/*
 * NoType and Unknown take -2 and -1; String then continues at 0, through Size at 7.
 */
namespace Mivoza.Pdf.Portfolios
{
    public enum PdfPortfolioAttributeDefinitionType
    {
        NoType = -2,
        Unknown = -1,
        String,
        Date,
        Number,
        FileName,
        Description,
        ModDate,
        CreationDate,
        Size
    }
}
