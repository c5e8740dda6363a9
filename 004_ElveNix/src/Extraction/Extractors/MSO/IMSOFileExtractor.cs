/*
 * Extracts content from an OpenMcdf CompoundFile into the scanned-data builder, guided by the
 * given entry names.
 */
using System.Collections.Generic;
using OpenMcdf;

namespace ElveNix.Extraction.Extractors.MSO
{
    public interface IMSOFileExtractor
    {
        void Extract(IScannedDataBuilder responseBuilder, CompoundFile compoundFile, IEnumerable<string> entries);
    }
}
