namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Numbering starts at 1 and runs to 8, so default(TextFileSet) is zero and matches no member.
    /// </summary>
    internal enum TextFileSet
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
