using System;
using System.ComponentModel;
using System.IO;
using Mivoza.Pdf.Pcl;

// ReSharper disable once CheckNamespace

namespace Mivoza.Pdf.Core.Cos
{
    /// <summary>
    /// Represents a PDF string object.
    /// </summary>
	public class PdfCosString : PdfCosObject
    {
        private string value;
        private byte[] binaryValue;

        /// <summary>
        /// Initializes a new instance of the PdfCosString class.
        /// </summary>
        public PdfCosString()
        {
            this.type = PdfCosObjectType.String;
        }

        /// <summary>
        /// Initializes a new instance of the PdfCosString class.
        /// </summary>
        /// <param name="value">The value.</param>
        public PdfCosString(string value)
            : this()
        {
            this.value = value;
        }

        /// <summary>
        /// Initializes a new instance of the PdfCosString class.
        /// </summary>
        /// <param name="value">The value.</param>
        internal PdfCosString(byte[] value)
            : this()
        {
            this.binaryValue = value;
        }

        /// <summary>
        /// Gets the string value.
        /// </summary>
        public string Value
        {
            get
            {
                return value;
            }
            set
            {
                // Clearing the binary bytes keeps them from overriding the new text when the
                // object is written.
                this.value = value;
                binaryValue = null;
            }
        }

        /// <summary>
        /// Gets the binary value.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public byte[] BinaryValue
        {
            get
            {
                return binaryValue;
            }
            internal set
            {
                // Unlike the Value setter, this leaves the text in place, so ToString and matching
                // still report the old text while the bytes are what get written.
                binaryValue = value;
            }
        }

        /// <summary>
        /// Returns a string that represents the current value.
        /// </summary>
        /// <returns>A string that represents the current value.</returns>
        public override string ToString()
        {
            return value;
        }

        internal override void Save(SaveContext writer, long filePosition)
        {
            // The text encoding is always computed, but a non-null binary value replaces it, so
            // raw bytes take precedence over the string.
            var data = PdfStringHelper.EncodeTextString(value);

            if (binaryValue != null)
            {
                data = binaryValue;
            }

            if (data != null)
            {
                // Encryption happens before escaping, so any parenthesis, backslash or control
                // byte produced by the cipher is still escaped below. The file position is
                // narrowed to int and used with generation 0.
                data = writer.SecurityHandler.Encrypt(data, (int)filePosition, 0);
            }
            
            // A null value with no binary bytes still writes an empty literal "()".
            WriteStringObject(writer.DocumentStream, data);
        }

        internal void WriteStringObject(Stream outputStream, byte[] data)
        {
            outputStream.WriteByte((byte)'(');

            if (data != null)
            {
                for (int i = 0; i < data.Length; i++)
                {
                    // Only these eight bytes are escaped; every other byte, including non-ASCII
                    // and other control bytes, is written unchanged inside the parentheses.
                    if (data[i] == '\n')
                    {
                        outputStream.WriteByte((byte)'\\');
                        outputStream.WriteByte((byte)'n'); // \n
                    }
                    else if (data[i] == '\r')
                    {
                        outputStream.WriteByte((byte)'\\');
                        outputStream.WriteByte((byte)'r'); // \r
                    }
                    else if (data[i] == '\t')
                    {
                        outputStream.WriteByte((byte)'\\');
                        outputStream.WriteByte((byte)'t'); // \t
                    }
                    else if (data[i] == '\b')
                    {
                        outputStream.WriteByte((byte)'\\');
                        outputStream.WriteByte((byte)'b'); // \b
                    }
                    else if (data[i] == '\f')
                    {
                        outputStream.WriteByte((byte)'\\');
                        outputStream.WriteByte((byte)'f'); // \f
                    }
                    else if (data[i] == '\\')
                    {
                        outputStream.WriteByte((byte)'\\');
                        outputStream.WriteByte((byte)'\\'); // \\
                    }
                    else if (data[i] == '(')
                    {
                        outputStream.WriteByte((byte)'\\');
                        outputStream.WriteByte((byte)'(');  // \(
                    }
                    else if (data[i] == ')')
                    {
                        outputStream.WriteByte((byte)'\\');
                        outputStream.WriteByte((byte)')'); // \)
                    }
                    else
                    {
                        outputStream.WriteByte(data[i]);
                    }
                }            
            }

            outputStream.WriteByte((byte)')');
        }

        /// <summary>
        /// Determines whether the specified value is logically identical (equal) to the current value.
        /// </summary>
        /// <returns>true if the specified value is logically identical (equal) to the current value; otherwise, false.</returns>
        /// <param name="objectToMatch">The object type to match.</param>
        protected internal override bool IsLogicalMatch(PdfCosObject objectToMatch)
        {
            var cosToMatch = objectToMatch as PdfCosString;

            if (cosToMatch == null)
            {
                return false;
            }

            // Only the text values are compared; two strings that differ only in their binary
            // bytes count as a match.
            return cosToMatch.Value == Value;
        }

        internal override PdfCosObject Clone()
        {
            // Both the text and the binary bytes are copied.
            return new PdfCosString(value)
            {
                binaryValue = binaryValue == null ? null : (byte[])binaryValue.Clone()
            };
        }
    }
}
