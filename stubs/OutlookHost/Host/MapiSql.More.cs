// Stand-in helper: the property tag of a column name that the SQL stand-in knows (for Outlook's Table columns).
namespace OutlookHost
{
    public static partial class MapiSql
    {
        internal static int TagOf(string name) => Tag(name);
    }
}
