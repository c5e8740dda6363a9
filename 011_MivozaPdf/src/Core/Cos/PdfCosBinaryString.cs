using System;
using Mivoza.Pdf.Pcl;
using Mivoza.Pdf.Primitives;
using System.Text;
using Mivoza.Pdf.DigitalSignatures;

namespace Mivoza.Pdf.Core.Cos
{
    /// <summary>
    /// Represents binary string that can be stored in the PdfCosObject and PdfCosDictionary.
    /// </summary>
    public class PdfCosBinaryString : PdfCosObject
    {
        private byte[] binaryString;

        /// <summary>
        /// Creates new instance of PdfCosBinaryString.
        /// </summary>
        public PdfCosBinaryString()
        {
            this.type = PdfCosObjectType.String;
        }

        /// <summary>
        /// Creates new instance of PdfCosBinaryString.
        /// </summary>
        /// <param name="value">Binary data.</param>
        public PdfCosBinaryString(byte[] value)
            : this()
        {
            this.binaryString = value;
        }

        /// <summary>
        /// Gets or sets value of the string.
        /// </summary>
        public byte[] Value
        {
            get { return this.binaryString; }
            set
            {
                this.binaryString = value;
            }
        }

        /// <summary>
        /// Hex text in upper case, two digits for each byte; null data gives "&lt;&gt;".
        /// </summary>
        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();

            if (this.binaryString != null)
            {
                for (int i = 0; i < this.binaryString.Length; i++)
                {
                    sb.AppendFormat("{0:X02}", this.binaryString[i]);
                }
            }

            return '<' + sb.ToString() + '>';
        }

        internal override void Save(SaveContext output, long objectIndex)
        {
            const string hexStr = "0123456789ABCDEF";

            int tempInt = 0;

            // Bytes are passed through the output's encryption step with the object number and
            // generation 0 before they are hex-encoded.
            byte[] buff = output.SecurityHandler.Encrypt(this.binaryString, (int)objectIndex, 0);

            // appends open hex bracket <
            output.DocumentStream.WriteByte((byte)'<');

            if (buff != null)
            {
                for (int i = 0; i < buff.Length; i++)
                {
                    // The high nibble is written first, so the byte 0x3A becomes "3A".
                    tempInt = (buff[i] >> 4) & 0x0F;

                    output.DocumentStream.WriteByte((byte)hexStr[tempInt]);

                    tempInt = buff[i] & 0x0F;

                    output.DocumentStream.WriteByte((byte)hexStr[tempInt]);
                }
            }

            // appends close hex bracket >
            output.DocumentStream.WriteByte((byte)'>');
        }

        /// <summary>
        /// A binary string never matches any object, not even one with the same bytes.
        /// </summary>
        protected internal override bool IsLogicalMatch(PdfCosObject objectToMatch)
        {
            return false;
        }

        internal override PdfCosObject Clone()
        {
            // The new object shares the same byte array, so changes to its bytes affect both
            // objects.
            return new PdfCosBinaryString(this.binaryString);
        }
    }
}
