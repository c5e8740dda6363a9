namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Numbering starts at 2, so a cast to int of any member is offset by two from its position.
    /// </summary>
    internal enum TiffFieldType
    {
        logID = 2,
        childWindow = 3,
        optionsMap = 4,
        fontInitialized = 5
    }
}
