/*
 * Whether listed HTML tag attributes are included or excluded, or unknown.
 */
namespace ElveNix.IO
{
    public enum HtmlTagAttributeModeType
    {
        unknown = 0,
        include = 1,
        exclude = 2
    }
}
