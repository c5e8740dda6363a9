/*
 * Three public point data kinds, implicitly numbered 0, 1, 2.
 */
namespace Mivoza.Pdf.Spatial
{
    public enum PdfPointDataType
    {
        Latitude,
        Longitude,
        Altitude
    }
}
