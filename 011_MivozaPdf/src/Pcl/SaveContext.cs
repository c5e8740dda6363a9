using System;
using System.IO;
using Mivoza.Pdf.Core.Security;

namespace Mivoza.Pdf.Pcl
{
    internal class SaveContext
    {
        /// <summary>
        /// The context id, stream and incremental flag are fixed here. The handler, offsets and last
        /// cross-reference offset can be changed later.
        /// </summary>
        internal SaveContext(int contextId, Stream documentStream, PdfSecurityHandler handler, bool incremental)
        {
            this.contextId = contextId;
            this.documentStream = documentStream;
            this.incremental = incremental;
            this.handler = handler;
        }

        internal int ContextId
        {
            get { return this.contextId; }
        } private int contextId;

        internal Stream DocumentStream
        {
            get { return this.documentStream; }
        } private Stream documentStream;

        internal PdfSecurityHandler SecurityHandler
        {
            get { return this.handler; }
            set { handler = value; }
        } private PdfSecurityHandler handler;

        /// <summary>
        /// This is null until it is assigned or ResizeObjectOffsets is first called.
        /// </summary>
        internal long[] ObjectOffsets
        {
            get { return this.objectOffsets; }
            set { objectOffsets = value; }
        } private long[] objectOffsets;

        /// <summary>
        /// The next object number to assign while objects are written.
        /// </summary>
        internal long ObjectNumber
        {
            get { return this.objectNumber; }
            set { this.objectNumber = value; }
        } private long objectNumber;

        internal long LastCrossReferenceOffset
        {
            get { return this.lastCrossReferenceOffset; }
            set { this.lastCrossReferenceOffset = value; }
        } private long lastCrossReferenceOffset;

        internal bool Incremental
        {
            get { return this.incremental; }
        } private bool incremental;

        /// <summary>
        /// This sizes the offsets array so that index xRefObjectNumber is valid; 5 gives a length
        /// of 6. Existing entries are kept, added ones start at zero, and a smaller number
        /// truncates the array. The count is cast to int.
        /// </summary>
        internal void ResizeObjectOffsets(long xRefObjectNumber)
        {
            Array.Resize(ref this.objectOffsets, (int)(xRefObjectNumber + 1));
        }
    }
}
