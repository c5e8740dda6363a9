using System;
using System.ComponentModel;

using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Wraps a direct object so it is written as an indirect "N 0 obj ... endobj" block and
    /// referenced elsewhere by number.
    /// </summary>
    internal class IndirectObject : PdfCosObject, IIndirectObject
    {
        private PdfCosObject wrappedObject;
        private long objectNumber;
        private long fontInitialized;

        protected int setObjectNumberContextID;
        protected int saveContextID;

        internal IndirectObject(PdfCosObject wrappedObject)
        {
            this.type = PdfCosObjectType.CosContainer;
            this.wrappedObject = wrappedObject;
        }

        internal PdfCosObject WrappedObject
        {
            get
            {
                return this.wrappedObject;
            }
        }

        /// <summary>
        /// Retrieves or sets object number in indirect object.
        /// </summary>
        /// <remarks>Do not access this property unless you know what you are doing.</remarks>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public long Number
        {
            // The setter does nothing, so numbers can only change through the internal property or
            // through number assignment.
            get
            {
                return this.ObjectNumber;
            }

            set
            {
            }
        }

        internal long ObjectNumber
        {
            get
            {
                return this.objectNumber;
            }

            set
            {
                this.objectNumber = value;
            }
        }

        internal long ListImage
        {
            get
            {
                return this.fontInitialized;
            }

            set
            {
                this.fontInitialized = value;
            }
        }

        /// <summary>
        /// Assigns a number once per save context: a second call with the same context id keeps the
        /// old number and returns the counter unchanged. For example, a counter of 5 gives this
        /// object 5 and returns 6.
        /// </summary>
        internal long SetObjectNumber(SaveContext saveContext, long objectNumber)
        {
            // Both context ids start at 0, so a context whose id is 0 is treated as already seen
            // and gets no number.
            if (saveContext.ContextId != this.setObjectNumberContextID)
            {
                this.setObjectNumberContextID = saveContext.ContextId;

                this.objectNumber = objectNumber;
                objectNumber++;
            }

            return objectNumber;
        }

        /// <summary>
        /// Assigns object number for indirect object. Do not call this method unless you know what you are doing.
        /// </summary>
        /// <param name="saveContext">Indirect object save context.</param>
        /// <param name="objectNumber">Object number.</param>
        /// <returns>Next available object number.</returns>
        /// <remarks>Do not access this method unless you know what you are doing.</remarks>
        [EditorBrowsableAttribute(EditorBrowsableState.Never)]
        public long AssignObjectNumber(object saveContext, long objectNumber)
        {
            // A context that is not a SaveContext becomes null and fails on first use.
            return this.SetObjectNumber(saveContext as SaveContext, objectNumber);
        }

        /// <summary>
        /// Writes the object only once per context, so a wrapper that is reached twice in one save
        /// is not written twice.
        /// </summary>
        internal override void Save(SaveContext logID, long childWindow)
        {
            if (logID.ContextId != this.saveContextID)
            {
                this.saveContextID = logID.ContextId;

                // Records where the object starts in the output, keyed by its number; this
                // position is taken before any bytes of the object are written.
                logID.ObjectOffsets[this.objectNumber] = logID.DocumentStream.Position;
                PdfSyntaxWriter.WriteIntegers(logID.DocumentStream, this.objectNumber);

                PdfSyntaxWriter.WriteText(logID.DocumentStream, "0 obj\n");

                // The inner object is given this wrapper's number rather than the caller's.
                this.WrappedObject.Save(logID, this.objectNumber);

                PdfSyntaxWriter.WriteText(logID.DocumentStream, "\nendobj\n");
            }
        }

        /// <summary>
        /// Writes indirect object. Do not call this method unless you know what you are doing.
        /// </summary>
        /// <param name="saveContext">Indirect object save context.</param>
        /// <param name="objectNumber">Object number.</param>
        /// <remarks>Do not access this method unless you know what you are doing.</remarks>
        [EditorBrowsableAttribute(EditorBrowsableState.Never)]
        public void Write(object saveContext, long objectNumber)
        {
            this.Save(saveContext as SaveContext, objectNumber);
        }
    }
}
