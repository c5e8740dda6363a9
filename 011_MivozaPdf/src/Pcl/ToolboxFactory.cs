/*
 * Groups ten internal static Dictionary<string, int> fields in one class that has no instance
 * members, so every holder shares the same maps. No field has an initializer and no static
 * constructor is declared, so each field is null until something assigns it, and lookups must wait
 * until then.
 */
using System.Collections.Generic;

namespace Mivoza.Pdf.Pcl
{
    internal class ToolboxFactory
    {
        internal static Dictionary<string, int> activeQuery;

        internal static Dictionary<string, int> messageAvailable;

        internal static Dictionary<string, int> handlerCount;

        internal static Dictionary<string, int> activeUriAndoptionsMap;

        internal static Dictionary<string, int> activeLockAndoptionsMap;

        internal static Dictionary<string, int> cancelSetAndoptionsMap;

        internal static Dictionary<string, int> colorDisposedAndoptionsMap;

        internal static Dictionary<string, int> keywordsCollectionAndoptionsMap;

        internal static Dictionary<string, int> urlAvailableAndoptionsMap;

        internal static Dictionary<string, int> valuesIDAndoptionsMap;
    }
}
