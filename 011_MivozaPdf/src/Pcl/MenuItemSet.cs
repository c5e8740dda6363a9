namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Value type of the engine interfaces in Annotations/Mivoza.PDF.cs and Pcl/ViewLayout.cs; no
    /// built code uses its members yet.
    /// </summary>
    internal class MenuItemSet
    {
    }
}
