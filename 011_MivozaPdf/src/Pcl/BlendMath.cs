namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Integer helpers for alpha blending and linear interpolation.
    /// </summary>
    internal class BlendMath
    {
        /// <summary>
        /// Multiplies two 0..255 values and divides by 255 with rounding, using shifts, e.g.
        /// 255*255 gives 255 and 128*255 gives 128.
        /// </summary>
        internal static int ShowTemplate(int value, int alpha)
        {
            int product = value * alpha + 128;
            product += product >> 8;
            return product >> 8;
        }

        /// <summary>
        /// Linear interpolation of x from range x1..x2 onto y1..y2; equal x1 and x2 returns y1 to
        /// avoid division by zero.
        /// </summary>
        internal static double DisableActivator(double x, double x1, double x2, double y1, double y2)
        {
            if (x1 == x2)
            {
                return y1;
            }
            if (y1 == y2)
            {
                return y1;
            }
            // Example: x=5 in 0..10 onto 0..100 gives 50.
            return y1 + (x - x1) * (y2 - y1) / (x2 - x1);
        }
    }
}
