using System;
using System.IO;
using Mivoza.Pdf.Core.Security;

namespace Mivoza.Pdf.Pcl
{
    internal class LineConverter
    {
        /// <summary>
        /// The revision, stream and metadata flag are fixed here. The handler, offsets and last
        /// cross-reference offset can be changed later.
        /// </summary>
        internal LineConverter(int revision, Stream documentStream, PdfSecurityHandler handler, bool encryptMetadata)
        {
            this.revision = revision;
            this.documentStream = documentStream;
            this.encryptMetadata = encryptMetadata;
            this.handler = handler;
        }

        internal int Revision
        {
            get { return this.revision; }
        } private int revision;

        internal Stream CurrentDocumentStream
        {
            get { return this.documentStream; }
        } private Stream documentStream;

        internal PdfSecurityHandler SecurityHandler
        {
            get { return this.handler; }
            set { handler = value; }
        } private PdfSecurityHandler handler;

        /// <summary>
        /// This is null until it is assigned or SetObjectOffset is first called.
        /// </summary>
        internal long[] ObjectOffsets
        {
            get { return this.objectOffsets; }
            set { objectOffsets = value; }
        } private long[] objectOffsets;

        internal long LastCrossReferenceOffset
        {
            get { return this.lastCrossReferenceOffset; }
            set { this.lastCrossReferenceOffset = value; }
        } private long lastCrossReferenceOffset;

        internal bool EncryptMetadata
        {
            get { return this.encryptMetadata; }
        } private bool encryptMetadata;

        /// <summary>
        /// This sizes the offsets array so that index xRefObjectNumber is valid; 5 gives a length
        /// of 6. Existing entries are kept, added ones start at zero, and a smaller number
        /// truncates the array. The count is cast to int.
        /// </summary>
        internal void SetObjectOffset(long xRefObjectNumber)
        {
            Array.Resize(ref this.objectOffsets, (int)(xRefObjectNumber + 1));
        }
    }
}
