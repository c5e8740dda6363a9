/*
 * Holds only lookup arrays and no methods, sized 17 and 256 entries.
 */
namespace Mivoza.Pdf.Pcl
{
    internal class EditorStream
    {
        /// <summary>
        /// (1 &lt;&lt; 4) + 1 gives 17 slots, indices 0 through 16.
        /// </summary>
        internal int[] logID = new int[(1 << 4) + 1];
        internal short[] childWindow = new short[(1 << 4) + 1];
        internal short[] optionsMap = new short[(1 << 4) + 1];
        internal int[] fontInitialized = new int[(1 << 8)];
    }
}
