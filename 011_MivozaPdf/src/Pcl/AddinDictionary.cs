/*
 * Wraps a ViewInfo and overrides its members so that each int argument naming the target (the only
 * int, or the second when there are two) is first mapped through the inherited
 * logToken.ViewDirectory. The mapped value then goes to the same-named method on the inherited
 * valuesPosition, and that method's result is returned unchanged. PrintPartition is the factory
 * that builds the wrapper.
 */
namespace Mivoza.Pdf.Pcl
{
    internal class AddinDictionary : ViewInfo
    {
        protected internal AddinDictionary(ViewLayout logID, SelectionInvoker childWindow) : base(logID, childWindow)
        {
        }
        /// <summary>
        /// Only the int is translated; the MemorySet passes through as given, and CopyDialog below
        /// splits its arguments the same way.
        /// </summary>
        internal override MemorySet DeleteDialog(MemorySet logID, int childWindow)
        {
            return valuesPosition.DeleteDialog(logID, logToken.ViewDirectory(childWindow));
        }
        internal override MemorySet CopyDialog(MemorySet logID, int childWindow)
        {
            return valuesPosition.CopyDialog(logID, logToken.ViewDirectory(childWindow));
        }
        /// <summary>
        /// The single-int overrides from here down to SplitDisk share one shape: translate the
        /// argument with ViewDirectory, then delegate.
        /// </summary>
        internal override int CleanStream(int logID)
        {
            return valuesPosition.CleanStream(logToken.ViewDirectory(logID));
        }
        internal override int ConnectPackage(int logID)
        {
            return valuesPosition.ConnectPackage(logToken.ViewDirectory(logID));
        }
        internal override int ReduceClient(int logID)
        {
            return valuesPosition.ReduceClient(logToken.ViewDirectory(logID));
        }
        internal override int CopyConnection(int logID)
        {
            return valuesPosition.CopyConnection(logToken.ViewDirectory(logID));
        }
        internal override int RegisterMenu(int logID)
        {
            return valuesPosition.RegisterMenu(logToken.ViewDirectory(logID));
        }
        internal override int FindMenuItem(int logID)
        {
            return valuesPosition.FindMenuItem(logToken.ViewDirectory(logID));
        }
        internal override int CopyPackage(int logID)
        {
            return valuesPosition.CopyPackage(logToken.ViewDirectory(logID));
        }
        internal override int SplitDisk(int logID)
        {
            return valuesPosition.SplitDisk(logToken.ViewDirectory(logID));
        }
        /// <summary>
        /// With two ints, the first goes through untouched and only the second is translated;
        /// FormatResource follows the same rule.
        /// </summary>
        internal override int SortWindow(int logID, int childWindow)
        {
            return valuesPosition.SortWindow(logID, logToken.ViewDirectory(childWindow));
        }
        internal override int FormatResource(int logID, int childWindow)
        {
            return valuesPosition.FormatResource(logID, logToken.ViewDirectory(childWindow));
        }
        /// <summary>
        /// The result is typed as ViewLayout, so callers can obtain a wrapper without naming this
        /// class.
        /// </summary>
        internal static ViewLayout PrintPartition(ViewLayout logID, SelectionInvoker childWindow)
        {
            return new AddinDictionary(logID, childWindow);
        }
    }
}
