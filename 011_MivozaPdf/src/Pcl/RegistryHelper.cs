/*
 * Flags enumeration with a zero member and five single bits, 1 through 16.
 */
using System;

namespace Mivoza.Pdf.Pcl
{
    [Flags]
    internal enum RegistryHelper
    {
        logID = 0,
        childWindow = 1,
        optionsMap = 2,
        fontInitialized = 4,
        currentHandler = 8,
        logToken = 16,
        /// <summary>
        /// Union of every member: 0|1|2|4|8|16 equals 31.
        /// </summary>
        keywordsCount = logID | childWindow | optionsMap | fontInitialized | currentHandler | logToken
    }
}
