/*
 * Internal enumeration of four members, explicitly numbered zero through three.
 */
namespace Mivoza.Pdf.Pcl
{
    internal enum PartitionLayout
    {
        logID = 0,
        childWindow = 1,
        optionsMap = 2,
        fontInitialized = 3
    }
}
