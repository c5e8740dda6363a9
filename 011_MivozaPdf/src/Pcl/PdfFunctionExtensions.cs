namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Arithmetic of the sampled functions.
    /// </summary>
    internal static class PdfFunctionExtensions
    {
        /// <summary>
        /// Maps x from [xMin, xMax] linearly onto [yMin, yMax] (the Interpolate of the PDF
        /// specification, 7.10.2).
        /// </summary>
        internal static double Interpolate(this double x, double xMin, double xMax, double yMin, double yMax)
        {
            return yMin + ((x - xMin) * ((yMax - yMin) / (xMax - xMin)));
        }
    }
}
