namespace Mivoza.Pdf.Core
{
    using System;
    using System.ComponentModel;
    using System.IO;

    /// <summary>
    /// Implements <see cref="PdfStream" />. Provides stream functionality for array of bytes.
    /// </summary>
    /// <remarks>
    /// <para>This class is small and fast.</para> 
    /// <para>May be preferred for small files.</para>
    /// <para>It is neccessary to use <see cref="PdfBlockStream"/> when document size is greater than 2GB - limit for <see cref="Byte" />[] array.</para>
    /// </remarks>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public class PdfMemoryStream : PdfStream
    {
        /// <summary>
        /// Array of bytes.
        /// </summary>
        private byte[] bytes;

        /// <summary>
        /// Position of the cursor.
        /// </summary>
        private long position;

        /// <summary>
        /// Initializes new instance of <see cref="PdfMemoryStream" />.
        /// </summary>
        /// <param name="size">Size of the array.</param>
        public PdfMemoryStream(int size)
        {
            this.bytes = new byte[size];
            this.position = 0;
        }

        /// <summary>
        /// Initializes new instance of <see cref="PdfMemoryStream" />.
        /// </summary>
        /// <param name="data">Data.</param>
        public PdfMemoryStream(byte[] data)
        {
            // The caller's array is used without copying. Length is always the array length, and
            // writes never grow it.
            this.bytes = data;
            this.position = 0L;
        }

        /// <summary>
        /// Gets internal array.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public byte[] Buffer
        {
            get
            {
                return this.bytes;
            }
        }

        /// <summary>
        /// Gets length of the stream.
        /// </summary>
        public override long Length
        {
            get
            {
                return this.bytes.Length;
            }
        }

        /// <summary>
        /// Gets or sets position of the cursor.
        /// </summary>
        public override long Position
        {
            get
            {
                return this.position;
            }

            set
            {
                // Only the upper bound is clamped; a value past the end becomes Length.
                this.position = value > this.bytes.Length ? this.bytes.Length : value;
            }
        }

        /// <summary>
        /// Indicates if data can be read from this stream.
        /// </summary>
        public override bool CanRead
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Indicates if data can be written to this stream.
        /// </summary>
        public override bool CanWrite
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Indicates if position of the cursor can be changed.
        /// </summary>
        public override bool CanSeek
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Reads count bytes from current position and copies them into the buffer at the specified offset.
        /// </summary>
        /// <param name="buffer">Output buffer.</param>
        /// <param name="offset">Write to buffer at the specified offset.</param>
        /// <param name="count">Amount of the bytes to read.</param>
        /// <returns>Read count bytes.</returns>
        public override int Read(byte[] buffer, int offset, int count)
        {
            if (this.bytes.Length == 0 || this.position == this.bytes.Length)
            {
                return 0;
            }

            // The count is limited to the bytes left before the end of the array.
            int read = (int)Math.Min(this.bytes.Length - this.position, count);
            System.Buffer.BlockCopy(this.bytes, (int)this.position, buffer, offset, read);

            this.position += read;

            return read;
        }

        /// <summary>
        /// Reads one byte from the current position.
        /// </summary>
        /// <returns>Read byte.</returns>
        public override int ReadByte()
        {
            if (this.position == this.bytes.Length)
            {
                return -1;
            }

            return this.bytes[this.position++];
        }

        /// <summary>
        /// Writes count bytes from buffer at the specified offset into current position in the stream.
        /// </summary>
        /// <param name="buffer">Input buffer.</param>
        /// <param name="offset">Read from buffer at the specified offset.</param>
        /// <param name="count">Amount of the bytes to write.</param>
        /// <exception cref="ObjectDisposedException"/>
        /// <exception cref="NotSupportedException"/>
        /// <exception cref="IOException"/>
        /// <exception cref="ArgumentException" />
        /// <exception cref="ArgumentOutOfRangeException"/>
        public override void Write(byte[] buffer, int offset, int count)
        {
            // Only the bytes that fit before the end of the array are copied; the array is never
            // enlarged.
            int toWrite = (int)Math.Min(this.bytes.Length - this.position, count);

            // Zero or less when the cursor is at the end or count is not positive, so nothing is
            // written.
            if (toWrite <= 0)  // document is longer.
            {
                return;
            }

            System.Buffer.BlockCopy(buffer, offset, this.bytes, (int)this.position, toWrite);

            this.position += toWrite;
        }

        /// <summary>
        /// Writes one byte to the current position in stream.
        /// </summary>
        /// <param name="value">Byte to write.</param>
        /// <exception cref="ObjectDisposedException"/>
        /// <exception cref="NotSupportedException"/>
        /// <exception cref="IOException"/>
        public override void WriteByte(byte value)
        {
            // Writing at the end is silently ignored.
            if (this.position < this.bytes.Length)
            {
                this.bytes[this.position++] = value;
            }
        }

        /// <summary>
        /// Sets length of the stream.
        /// </summary>
        /// <param name="value">Length value.</param>
        /// <remarks>
        /// <para>May cut existing stream.</para>
        /// </remarks>
        public override void SetLength(long value)
        {
            // Replaces the array and keeps the common prefix: shrinking 10 bytes to 4 keeps the
            // first four, and growing pads with zeros. Clones and earlier Buffer results keep the
            // old array.
            if (value != this.bytes.Length)
            {
                byte[] data = new byte[value];
                int size = Math.Min(this.bytes.Length, data.Length);

                System.Buffer.BlockCopy(this.bytes, 0, data, 0, size);

                this.bytes = data;

                if (this.position > data.Length)
                {
                    this.position = data.Length;
                }
            }
        }

        /// <summary>
        /// Flushes data from cache to the stream.
        /// </summary>
        /// <remarks>
        /// <para>Has no effect on <see cref="PdfMemoryStream" />.</para>
        /// </remarks>
        public override void Flush()
        {
        }

        /// <summary>
        /// Sets position of the cursor in the stream.
        /// </summary>
        /// <param name="offset">Offset.</param>
        /// <param name="origin"><see cref="SeekOrigin" /> sets relative position of the cursor.</param>
        /// <returns>Actual position of the cursor.</returns>
        public override long Seek(long offset, SeekOrigin origin)
        {
            switch (origin)
            {
                case SeekOrigin.Begin:
                    this.position = offset;
                    break;
                case SeekOrigin.Current:
                    this.position += offset;
                    break;
                case SeekOrigin.End:
                    // End is relative to Length: the offset is added, then the result is clamped
                    // to 0..Length.
                    this.position = this.bytes.Length + offset;
                    break;
            }

            if (this.position < 0)
            {
                this.position = 0;
            }

            if (this.position > this.bytes.Length)
            {
                this.position = this.bytes.Length;
            }

            return this.position;
        }

        /// <summary>
        /// Reads the next byte from the stream without advancing the current position in the stream.
        /// </summary>
        /// <returns>Next byte from the stream.</returns>
        public override int Peek()
        {
            if (this.position == this.bytes.Length)
            {
                return -1;
            }

            return this.bytes[this.position];
        }

        /// <summary>
        /// Copies into specified stream
        /// </summary>
        /// <param name="stream">Destination stream.</param>
        public override void WriteTo(Stream stream)
        {
            // Always writes the whole array regardless of the cursor.
            stream.Write(this.bytes, 0, this.bytes.Length);
        }

        /// <summary>
        /// Clones this instance of <see cref="PdfMemoryStream" />.
        /// </summary>
        /// <returns>Cloned instance.</returns>
        public override PdfStream Clone()
        {
            // The clone shares the byte array, so changes show in both until either one calls
            // SetLength. Each has its own cursor, starting at 0.
            PdfMemoryStream result = new PdfMemoryStream(this.bytes);
            result.position = 0L;
            return result;
        }
    }
}
