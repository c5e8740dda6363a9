namespace Mivoza.Pdf.Core.Fonts
{
    using Mivoza.Pdf.Core.Cos;

    /// <summary>
    /// The COS object of an embedded font program, as the font walks of Pcl/PdfCosDictionary.cs
    /// (PclFontWalkDictionary) collect them.
    /// </summary>
    internal class PdfCosFontProgram : PdfCosDictionaryContainer
    {
    }
}
