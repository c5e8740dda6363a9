namespace Mivoza.Pdf.Pcl
{
    using System.Text;

    /// <summary>
    /// The byte encoding of content-stream text: each character below 256 becomes one byte (ISO 8859-1).
    /// </summary>
    internal static class FontEncodings
    {
        internal static readonly Encoding Default = Encoding.GetEncoding(28591);
    }
}
