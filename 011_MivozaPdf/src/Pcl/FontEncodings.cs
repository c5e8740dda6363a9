namespace Mivoza.Pdf.Pcl
{
    using Mivoza.Pdf.Core.Encodings;

    /// <summary>
    /// The byte encoding of content-stream text that is written as codes: WinAnsiEncoding (code
    /// page 1252), which the simple fonts' dictionaries name and their widths follow.
    /// </summary>
    internal static class FontEncodings
    {
        internal static readonly PdfEncoding Default = PdfEncoding.Create("/WinAnsiEncoding");
    }
}
