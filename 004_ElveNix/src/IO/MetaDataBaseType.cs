/*
 * Kinds of metadata source: hidden xlsx content or a property set.
 */
namespace ElveNix.IO
{
    public enum MetaDataBaseType
    {
        xlsx_hidden = 0,
        property_set = 1
    }
}
