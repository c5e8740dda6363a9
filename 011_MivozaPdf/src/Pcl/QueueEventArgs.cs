/*
 * Internal enumeration of three members, implicitly numbered 0, 1, 2.
 */
namespace Mivoza.Pdf.Pcl
{
    internal enum QueueEventArgs
    {
        logID,
        childWindow,
        optionsMap
    }
}
