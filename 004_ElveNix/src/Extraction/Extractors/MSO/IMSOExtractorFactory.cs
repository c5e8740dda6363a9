/*
 * Picks an extractor for a compound document from the names of its entries.
 */
using System.Collections.Generic;

namespace ElveNix.Extraction.Extractors.MSO
{
    public interface IMSOExtractorFactory
    {
        IMSOFileExtractor GetMSOFileExtractor(IEnumerable<string> entries);
    }
}
