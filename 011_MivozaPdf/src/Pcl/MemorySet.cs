namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Value type of the engine interfaces in Pcl/ViewLayout.cs and Pcl/OutlineDesigner.cs,
    /// passed through unchanged by the ViewInfo wrappers; no built code uses its members.
    /// </summary>
    internal class MemorySet
    {
    }
}
