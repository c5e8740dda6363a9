using System.Collections.Generic;
using OpenMcdf;
using ElveNix.IO;

namespace ElveNix.Extraction.Extractors.MSO
{
    /// <summary>
    /// Template for one legacy Office type: the subclass supplies the identified type and reads
    /// the text from the compound file's streams.
    /// </summary>
    public abstract class MSOExtractor : IMSOFileExtractor
    {
        protected readonly SyncData syncData;

        protected CFStorage compoundRoot;

        protected IEnumerable<string> entries;

        protected MSOExtractor(SyncData syncData)
        {
            this.syncData = syncData;
        }

        public void Extract(IScannedDataBuilder responseBuilder, CompoundFile compoundFile, IEnumerable<string> entries)
        {
            this.compoundRoot = compoundFile.RootStorage;
            this.entries = entries;

            SetIdentifiedType(responseBuilder);
            ExtractPlainText(responseBuilder);
        }

        public abstract void SetIdentifiedType(IScannedDataBuilder responseBuilder);

        public abstract void ExtractPlainText(IScannedDataBuilder responseBuilder);
    }
}
