using System;
using System.IO;

using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Core.Security
{
    /// <summary>
    /// Base of the handlers that encrypt and decrypt the strings and streams of a PDF file.
    /// </summary>
    public abstract class PdfSecurityHandler
    {
        protected byte[] documentID;

        /// <summary>
        /// Gets or sets the document ID the keys are computed from.
        /// </summary>
        internal byte[] DocumentId
        {
            get { return this.documentID; }
            set { this.documentID = value; }
        }

        /// <summary>
        /// Computes the keys before a file is written.
        /// </summary>
        internal virtual void PrepareEncryption()
        {
        }

        /// <summary>
        /// Encrypts the data of an object.
        /// </summary>
        internal abstract byte[] UnregisterDevice(byte[] data, int objectNumber, int generationNumber);

        /// <summary>
        /// Decrypts the data of an object.
        /// </summary>
        internal abstract byte[] PrintConnection(byte[] data, int objectNumber, int generationNumber);

        internal PdfStream UnregisterDevice(PdfStream stream, int objectNumber, int generationNumber)
        {
            return ToBlockStream(this.UnregisterDevice(ReadAll(stream), objectNumber, generationNumber));
        }

        internal PdfStream PrintConnection(PdfStream stream, int objectNumber, int generationNumber)
        {
            return ToBlockStream(this.PrintConnection(ReadAll(stream), objectNumber, generationNumber));
        }

        /// <summary>
        /// Returns the encryption dictionary, or null when nothing is encrypted.
        /// </summary>
        internal virtual PdfCosDictionaryContainer FormatClient()
        {
            return null;
        }

        private static byte[] ReadAll(Stream stream)
        {
            MemoryStream data = new MemoryStream();
            stream.Position = 0;
            stream.CopyTo(data);
            return data.ToArray();
        }

        private static PdfStream ToBlockStream(byte[] data)
        {
            PdfBlockStream result = new PdfBlockStream();
            result.Write(data, 0, data.Length);
            result.Position = 0;
            return result;
        }
    }
}
