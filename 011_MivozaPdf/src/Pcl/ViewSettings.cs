/*
 * Internal enumeration with two members, implicitly valued 0 and 1.
 */
namespace Mivoza.Pdf.Pcl
{
    internal enum ViewSettings
    {
        logID,
        childWindow
    }
}
