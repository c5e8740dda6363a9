/*
 * Chooses an OOXML extractor either from a target string or from the package's archive entries.
 */
using System.Collections.Generic;
using SharpCompress.Archives;

namespace ElveNix.Extraction.Extractors.OOXML
{
    public interface IOOXMLExtractorFactory
    {
        IOOXMLExtractor GetOOXMLExtractor(string target);
        IOOXMLExtractor GetOOXMLExtractor(IEnumerable<IArchiveEntry> entries);

    }
}
