namespace Mivoza.Pdf.Core.Fonts
{
    /// <summary>
    /// A TrueType font program object; the key type of the sets the font walks of
    /// Pcl/PdfCosDictionary.cs (PclFontWalkDictionary) return.
    /// </summary>
    internal class PdfCosTrueTypeFont : PdfCosFontProgram
    {
    }
}
