/*
 * Holds only fields and no methods; other code in the assembly reads and writes them directly.
 */
namespace Mivoza.Pdf.Pcl
{
    internal class ActivitySet
    {
        internal int barLength;
        /// <summary>
        /// Each array has four slots, allocated at construction.
        /// </summary>
        internal bool[] logID = new bool[4];
        internal int[] optionsMap = new int[4];

        internal int[] fontInitialized = new int[4];
        internal int currentHandler;
        internal int keywordsCount;

        internal int logToken;
        internal int valuesHandle;
    }
}
