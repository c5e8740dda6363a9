/*
 * Internal enumeration of six members, implicitly numbered 0 through 5.
 */
namespace Mivoza.Pdf.Pcl
{
    internal enum TextFileTable
    {
        logID = 0,
        childWindow,
        optionsMap,
        fontInitialized,
        currentHandler,
        logToken
    }
}
