/*
 * Whether a listed feature set is included or excluded, or unknown.
 */
namespace ElveNix.IO
{
    public enum FeaturesModeType
    {
        unknown = 0,
        include = 1,
        exclude = 2
    }
}
