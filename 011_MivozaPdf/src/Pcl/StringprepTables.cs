using Mivoza.Pdf.GL;
using Mivoza.Pdf.IO.IL;
using Mivoza.Pdf.IO.Windows.Text;

namespace Mivoza.Pdf.Pcl
{
    internal partial class StringprepTables
    {
        /// <summary>
        /// These static fields start as null, and nothing in this declaration assigns them, so
        /// every reader must run only after they are set.
        /// </summary>
        internal static char[][] logID;

        internal static char[] childWindow;

        internal static char[] optionsMap;

        internal static string[] fontInitialized;

        internal static char[] currentHandler;

        internal static string[] logToken;

        internal static char[] keywordsCount;

        internal static char[] valuesHandle;

        /// <summary>
        /// Jagged arrays: each row can have its own length and can be null, so check each row
        /// separately.
        /// </summary>
        internal static char[][] activeValues;

        internal static char[][] activeQuery;

        internal static char[][] handlerLength;

        internal static char[][] versionInstance;

        internal static char[][] firstLine;

        internal static char[][] childTimer;

        internal static char[][] valuesList;

        internal static char[][] valuesPosition;

        internal static char[][] nextOutput;

        internal static char[][] userDataEnabled;
    }
}
