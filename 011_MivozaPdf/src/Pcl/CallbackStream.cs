using System.Globalization;
using System.IO;

using Mivoza.Pdf.Content;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Stream whose data is produced by a callback while saving; /Length is held as an indirect
    /// number object so its value can be filled in after the data is written.
    /// </summary>
    internal class CallbackStream : Mivoza.Pdf.Core.Cos.PdfCosStream
    {
        protected Stream sourceStream;

        private bool disposeSource;
        internal ClientLayout writeData;

        internal CallbackStream(Stream sourceStream, bool disposeSource)
        {
            this.sourceStream = sourceStream;
            this.disposeSource = disposeSource;
            Mivoza.Pdf.Core.Cos.PdfCosNumber length = new Mivoza.Pdf.Core.Cos.PdfCosNumber();
            // The length is written as a reference, so the dictionary can go out before its value
            // is known.
            Mivoza.Pdf.Pcl.IndirectObject indLength = new Mivoza.Pdf.Pcl.IndirectObject(length);

            this[Mivoza.Pdf.Core.PdfNames.Length] = indLength;
        }

        internal bool DisposeSource
        {
            get
            {
                return this.disposeSource;
            }

            set
            {
                this.disposeSource = value;
            }
        }

        public override string ToString()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0} {1} obj\r\n{2}\r\nstream\r\n...\r\nendstream\r\nendobj", this.ObjectNumber, this.GenerationNumber, base.ToString());
        }

        internal override void Save(SaveContext logID, long childWindow)
        {
            if ((!this.IsDirty) && logID.Incremental)
            {
                return;
            }

            if (logID.ContextId != this.saveContextID)
            {
                this.saveContextID = logID.ContextId;

                logID.ObjectOffsets[this.ObjectNumber] = logID.DocumentStream.Position;
                PdfSyntaxWriter.WriteIntegers(logID.DocumentStream, this.ObjectNumber);

                PdfSyntaxWriter.WriteText(logID.DocumentStream, "0 obj\n");

                this.SaveDictionary(logID, this.ObjectNumber);

                PdfSyntaxWriter.WriteText(logID.DocumentStream, "\nstream\n");

                // The length is measured as the output positions just before and just after the
                // callback runs, so only the bytes the callback writes are counted.
                long position1 = logID.DocumentStream.Position;

                if (this.writeData != null)
                {
                    // With no callback set, the stream body is empty and the length comes out as
                    // 0.
                    this.writeData(this.sourceStream, logID, this.ObjectNumber);
                }

                long position2 = logID.DocumentStream.Position;

                PdfSyntaxWriter.WriteText(logID.DocumentStream, "\nendstream");

                PdfSyntaxWriter.WriteText(logID.DocumentStream, "\nendobj\n");

                IndirectObject length = this[Mivoza.Pdf.Core.PdfNames.Length] as IndirectObject;
                PdfCosNumber number = length.WrappedObject as PdfCosNumber;
                // The value is set after the reference has been written, so the length object
                // itself must be written later in the save to carry this number.
                number.Value = position2 - position1;

                // The source stream is disposed only when ownership was passed in at construction.
                if (this.disposeSource == true)
                {
                    this.sourceStream.Dispose();
                }
            }
        }

    }
}
