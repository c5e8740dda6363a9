using Newtonsoft.Json;

namespace ElveNix.IO
{
    /// <summary>
    /// A class representation of the results of a metadata extractor.
    /// </summary>
    public class ExtractedDataMetaData : ExtractedDataBase
    {
    }
}
