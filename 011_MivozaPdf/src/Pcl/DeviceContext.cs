namespace Mivoza.Pdf.Pcl
{
    using Mivoza.Pdf.Core.Cos;

    /// <summary>
    /// The document catalog, written as an indirect object.
    /// </summary>
    internal class DeviceContext : PdfCosDictionaryContainer
    {
        internal DeviceContext()
        {
        }

        /// <summary>
        /// Takes over the entries of the catalog read from a file; both share one item map.
        /// </summary>
        internal DeviceContext(PdfCosDictionary catalog)
            : base(catalog.DisableDrive)
        {
        }
    }
}
