namespace Mivoza.Pdf.Pcl
{
    using Mivoza.Pdf.Core.Cos;

    /// <summary>
    /// Marker a TrueType font dictionary carries under /XFPDF:P while its font program is still to
    /// be embedded; it holds the component that builds the program (a TrueTypeFontEmbedder). It is
    /// removed when the program is embedded, and written as null if a file is saved before that.
    /// </summary>
    internal class PendingFontProgram : PdfCosObject
    {
        internal PendingFontProgram(object component)
        {
            this.type = PdfCosObjectType.Null;
            this.SortComponent = component;
        }

        internal object SortComponent { get; private set; }

        internal override void Save(SaveContext output, long objectIndex)
        {
            PdfSyntaxWriter.WriteText(output.DocumentStream, "null");
        }
    }
}
