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
        private PdfCosObject childWindow;
        private long optionsMap;
        private long fontInitialized;

        protected int currentHandler;
        protected int logToken;

        internal IndirectObject(PdfCosObject logID)
        {
            this.type = PdfCosObjectType.CosContainer;
            this.childWindow = logID;
        }

        internal PdfCosObject OrderCommand
        {
            get
            {
                return this.childWindow;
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
                return this.DisableConfig;
            }

            set
            {
            }
        }

        internal long DisableConfig
        {
            get
            {
                return this.optionsMap;
            }

            set
            {
                this.optionsMap = value;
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
        internal long EditSelection(SaveContext logID, long childWindow)
        {
            // Both context ids start at 0, so a context whose id is 0 is treated as already seen
            // and gets no number.
            if (logID.ContextId != this.currentHandler)
            {
                this.currentHandler = logID.ContextId;

                this.optionsMap = childWindow;
                childWindow++;
            }

            return childWindow;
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
            return this.EditSelection(saveContext as SaveContext, objectNumber);
        }

        /// <summary>
        /// Writes the object only once per context, so a wrapper that is reached twice in one save
        /// is not written twice.
        /// </summary>
        internal override void Save(SaveContext logID, long childWindow)
        {
            if (logID.ContextId != this.logToken)
            {
                this.logToken = logID.ContextId;

                // Records where the object starts in the output, keyed by its number; this
                // position is taken before any bytes of the object are written.
                logID.ObjectOffsets[this.optionsMap] = logID.DocumentStream.Position;
                PdfSyntaxWriter.WriteIntegers(logID.DocumentStream, this.optionsMap);

                PdfSyntaxWriter.WriteText(logID.DocumentStream, "0 obj\n");

                // The inner object is given this wrapper's number rather than the caller's.
                this.OrderCommand.Save(logID, this.optionsMap);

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
