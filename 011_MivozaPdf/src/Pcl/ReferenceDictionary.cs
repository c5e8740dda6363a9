/*
 * Wraps a ViewInfo and overrides only DeleteDialog and CopyDialog, passing both arguments
 * unchanged to the inherited valuesPosition, while every other member keeps ViewInfo's behaviour.
 */
namespace Mivoza.Pdf.Pcl
{
    internal class ReferenceDictionary : ViewInfo
    {
        protected internal ReferenceDictionary(ViewLayout logID, SelectionInvoker childWindow) : base(logID, childWindow)
        {
        }
        internal override MemorySet DeleteDialog(MemorySet logID, int childWindow)
        {
            return valuesPosition.DeleteDialog(logID, childWindow);
        }
        internal override MemorySet CopyDialog(MemorySet logID, int childWindow)
        {
            return valuesPosition.CopyDialog(logID, childWindow);
        }
        /// <summary>
        /// Factory matching AddinDictionary.PrintPartition; it returns the new wrapper typed as a
        /// ViewLayout.
        /// </summary>
        internal static ViewLayout PrintPartition(ViewLayout logID, SelectionInvoker childWindow)
        {
            return new ReferenceDictionary(logID, childWindow);
        }
    }
}
