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
        internal abstract byte[] Encrypt(byte[] data, int objectNumber, int generationNumber);

        /// <summary>
        /// Decrypts the data of an object.
        /// </summary>
        internal abstract byte[] Decrypt(byte[] data, int objectNumber, int generationNumber);

        internal PdfStream Encrypt(PdfStream stream, int objectNumber, int generationNumber)
        {
            return ToBlockStream(this.Encrypt(ReadAll(stream), objectNumber, generationNumber));
        }

        internal PdfStream Decrypt(PdfStream stream, int objectNumber, int generationNumber)
        {
            return ToBlockStream(this.Decrypt(ReadAll(stream), objectNumber, generationNumber));
        }

        private MemoryStream partsData;
        private int partsObjectNumber;
        private int partsGenerationNumber;

        /// <summary>
        /// Begins the data of an object that is written in parts (WritePart) and encrypted as a
        /// whole when it ends (EndParts).
        /// </summary>
        internal void BeginParts(int objectNumber, int generationNumber)
        {
            this.partsData = new MemoryStream();
            this.partsObjectNumber = objectNumber;
            this.partsGenerationNumber = generationNumber;
        }

        /// <summary>
        /// Adds a part of the data of the object begun with BeginParts; it reaches the output
        /// when the object ends.
        /// </summary>
        internal void WritePart(byte[] data, int offset, int count, Stream output)
        {
            this.partsData.Write(data, offset, count);
        }

        /// <summary>
        /// Encrypts the data of the object begun with BeginParts and writes it to the output.
        /// </summary>
        internal void EndParts(Stream output)
        {
            byte[] data = this.Encrypt(this.partsData.ToArray(), this.partsObjectNumber, this.partsGenerationNumber);
            output.Write(data, 0, data.Length);
            this.partsData = null;
        }

        /// <summary>
        /// Encrypts the data of an object read from the input, from its current position to its
        /// end, and writes it to the output.
        /// </summary>
        internal void EncryptStream(Stream input, Stream output, int objectNumber, int generationNumber)
        {
            MemoryStream data = new MemoryStream();
            input.CopyTo(data);
            byte[] encrypted = this.Encrypt(data.ToArray(), objectNumber, generationNumber);
            output.Write(encrypted, 0, encrypted.Length);
        }

        /// <summary>
        /// Returns the encryption dictionary, or null when nothing is encrypted.
        /// </summary>
        internal virtual PdfCosDictionaryContainer CreateEncryptionDictionary()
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
