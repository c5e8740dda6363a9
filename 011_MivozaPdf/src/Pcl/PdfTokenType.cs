namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Implicit numbering runs from 0 to 23; inserting a member shifts every later value.
    /// </summary>
    internal enum PdfTokenType
    {
        logID,
        childWindow,
        optionsMap,
        fontInitialized,
        currentHandler,
        logToken,
        keywordsCount,
        valuesHandle,
        activeValues,
        activeQuery,
        handlerLength,
        versionInstance,
        firstLine,
        childTimer,
        valuesList,
        valuesPosition,
        nextOutput,
        userDataEnabled,
        childKeywords,
        cancelCache,
        pathDisposed,
        messageCollection,
        rootNames,
        wrapperToken
    }
}
