/*
 * Internal enumeration of five members, implicitly numbered 0 through 4.
 */
namespace Mivoza.Pdf.Pcl
{
    internal enum WindowLayout
    {
        logID,
        childWindow,
        optionsMap,
        fontInitialized,
        currentHandler
    }
}
