/*
 * Extracts content from the SharpCompress entries of an OOXML package into the scanned-data
 * builder.
 */
using System.Collections.Generic;
using ElveNix.IO;
using SharpCompress.Archives;

namespace ElveNix.Extraction.Extractors.OOXML
{
    public interface IOOXMLExtractor
    {
        void Extract(IScannedDataBuilder responseBuilder, IEnumerable<IArchiveEntry> entries);
    }
}
