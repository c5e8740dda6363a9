namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Coding state that SelectionStack keeps for a Group 4 TIFF frame. SelectionStack decodes the
    /// strips through the CCITT decoder (AspectScope), so no member of it is used.
    /// </summary>
    internal class ClientLoader
    {
    }
}
