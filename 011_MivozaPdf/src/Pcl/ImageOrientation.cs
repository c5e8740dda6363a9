namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Numbering starts at 1 and runs to 8, so default(ImageOrientation) is zero and matches no member.
    /// </summary>
    internal enum ImageOrientation
    {
        logID = 1,
        childWindow,
        optionsMap,
        fontInitialized,
        currentHandler,
        logToken,
        keywordsCount,
        valuesHandle
    }
}
