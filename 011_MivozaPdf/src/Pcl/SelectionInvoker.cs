namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Index conversion that the ViewInfo wrappers (AddinDictionary) apply before they forward a
    /// call to the wrapped ViewLayout.
    /// </summary>
    internal interface SelectionInvoker
    {
        int ViewDirectory(int logID);
    }
}
