using System;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Pcl
{
    internal class CrossReferenceEntry
    {
        /// <summary>
        /// The object and generation numbers identify the object. No key is set until
        /// ObjectEncryptionKey is assigned.
        /// </summary>
        internal CrossReferenceEntry(long objectNumber, int generationNumber, char buildAction) 
        { 
            this.objectNumber = objectNumber;
            this.generationNumber = generationNumber;
            this.buildAction = buildAction;
        }

        /// <summary>
        /// This copies the identity fields and shares the same key object reference rather than a
        /// copy.
        /// </summary>
        internal CrossReferenceEntry(CrossReferenceEntry other)
        {
            this.objectNumber = other.objectNumber;
            this.generationNumber = other.generationNumber;
            this.buildAction = other.buildAction;

            this.encryptionKey = other.ObjectEncryptionKey;
        }

        internal long ObjectNumber
        {
            get { return this.objectNumber; }
        } private long objectNumber;

        internal int GenerationNumber
        {
            get { return this.generationNumber; }
        } private int generationNumber;

        internal char BuildAction
        {
            get { return this.buildAction; }
        } private Char buildAction;

        internal PdfCosObject ObjectEncryptionKey
        {
            get { return this.encryptionKey; } 
            set { this.encryptionKey = value; } 
        } private PdfCosObject encryptionKey;
    }
}
