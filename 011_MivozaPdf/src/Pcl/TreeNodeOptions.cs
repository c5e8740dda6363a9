/*
 * Flags enumeration with a zero member and six single bits, 1 through 32.
 */
using System;

namespace Mivoza.Pdf.Pcl
{
    [Flags]
    internal enum TreeNodeOptions
    {
        logID = 0,
        childWindow = 1,
        optionsMap = 2,
        fontInitialized = 4,
        currentHandler = 8,
        logToken = 16,
        keywordsCount = 32,
        /// <summary>
        /// Union of all members: 1|2|4|8|16|32 equals 63.
        /// </summary>
        valuesHandle = logID | childWindow | optionsMap | fontInitialized | currentHandler | logToken | keywordsCount
    }
}
