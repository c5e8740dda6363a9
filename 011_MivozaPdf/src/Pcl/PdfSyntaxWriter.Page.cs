namespace Mivoza.Pdf.Pcl
{
    using Mivoza.Pdf.Core.Cos;
    using Mivoza.Pdf.Graphics;

    /// <summary>
    /// The part of PdfSyntaxWriter that writes page geometry.
    /// </summary>
    internal static partial class PdfSyntaxWriter
    {
        /// <summary>
        /// Appends to a page-envelope stream the clip to the page box ("x y w h re W n"), so content
        /// written after it stays inside the visible page.
        /// </summary>
        internal static void WritePageClip(PdfCosStream stream, PdfStandardRectangle box)
        {
            WriteReals(stream.InternalStream, box.LLX, box.LLY, box.URX - box.LLX, box.URY - box.LLY);
            WriteText(stream.InternalStream, "re W n\n");
        }
    }
}
