/*
 * Interpolation modes with explicit values 1 and 3; no member has 2.
 */
namespace Mivoza.Pdf.PdfFunctions
{
    public enum PdfFunctionInterpolationMode
    {
        Linear = 1,
        CubicSpline = 3
    }
}
