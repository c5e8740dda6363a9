namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Coding state that TiffFaxDecoder keeps for a Group 4 TIFF frame. TiffFaxDecoder decodes the
    /// strips through the CCITT decoder (CcittFaxDecoder), so no member of it is used.
    /// </summary>
    internal class FaxCodingState
    {
    }
}
