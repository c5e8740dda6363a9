namespace Mivoza.Pdf.Pcl
{
    using Mivoza.Pdf.Core;
    using System;
    using System.IO;

    /// <summary>
    /// Implements <see cref="PdfStream" />.
    /// </summary>
    internal class BufferedPdfStream : PdfStream
    {
        /// <summary>
        /// Stream to wrap.
        /// </summary>
        private Stream baseStream;

        /// <summary>
        /// Buffer.
        /// </summary>
        private byte[] cache;

        /// <summary>
        /// Amount of bytes in the buffer.
        /// </summary>
        private int cacheLength;

        /// <summary>
        /// Position in the buffer.
        /// </summary>
        private int cachePosition;

        /// <summary>
        /// Offset of the buffer in the stream.
        /// </summary>
        private long cacheOffset;

        /// <summary>
        /// Initializes new instance of <see cref="BufferedPdfStream" />.
        /// </summary>
        /// <param name="stream">Stream to wrap.</param>
        internal BufferedPdfStream(Stream stream)
        {
            // Buffered reader over another stream. Position is cacheOffset + cachePosition, and
            // the cache holds the base bytes from cacheOffset for cacheLength bytes. After each
            // fill the base stream sits just past the cached range.
            this.baseStream = stream;
            this.cachePosition = 0;
            // Positions are absolute in the base stream, starting wherever it stood when wrapped.
            this.cacheOffset = stream.Position;

            this.cache = new byte[65536]; // buffer is not part of the document. Size of the buffer decreases chance of I/O operations.
            // The first window is filled during construction. Near the end it can be shorter than
            // 64 KiB, or 0.
            this.cacheLength = stream.Read(this.cache, 0, this.cache.Length); // read data from stream
        }

        //
        // Summary:
        //     Gets the length in bytes of the stream.
        //
        // Returns:
        //     A long value representing the length of the stream in bytes.
        //
        // Exceptions:
        //   T:System.NotSupportedException:
        //     A class derived from Stream does not support seeking. 
        //
        //   T:System.ObjectDisposedException:
        //     Flush was called after the stream was closed. 
        public override long Length
        {
            get
            {
                return this.baseStream.Length;
            }
        }
        //
        // Summary:
        //     Gets or sets the position within the current stream.
        //
        // Returns:
        //     The current position within the stream.
        //
        // Exceptions:
        //   T:System.IO.IOException:
        //     An I/O error occurs. 
        //
        //   T:System.NotSupportedException:
        //     The stream does not support seeking. 
        //
        //   T:System.ObjectDisposedException:
        //     Methods were called after the stream was closed.
        public override long Position
        {
            get
            {
                return this.cacheOffset + this.cachePosition;
            }

            set
            {
                if (value != this.Position)
                {
                    // Rewinding to the start of the window reuses the cached bytes without I/O.
                    if (value == this.cacheOffset)
                    {
                        this.cachePosition = 0;
                    }
                    else if (value < this.cacheOffset)
                    {
                        this.baseStream.Position = value;
                        // The offset is read back from the base stream rather than taken from
                        // value, so the window matches where the base actually landed.
                        this.cacheOffset = this.baseStream.Position;
                        this.cachePosition = 0;
                        this.cacheLength = this.baseStream.Read(this.cache, 0, this.cache.Length);
                    }
                    else
                    {
                        // With cacheOffset 1000 and cacheLength 65536, position 5000 becomes index
                        // 4000; position 70000 is outside the window and causes a refill there.
                        if (value - this.cacheOffset < this.cacheLength) // position is in the buffer.
                        {
                            this.cachePosition = (int)(value - this.cacheOffset);
                        }
                        else // move buffer
                        {
                            this.baseStream.Position = value;
                            this.cacheOffset = this.baseStream.Position;
                            this.cachePosition = 0;
                            this.cacheLength = this.baseStream.Read(this.cache, 0, this.cache.Length);
                        }
                    }
                }
            }
        }

        //
        // Summary:
        //     Gets a value indicating whether the current stream supports reading.
        //
        // Returns:
        //     true if the stream supports reading; otherwise, false.
        public override bool CanRead
        {
            get
            {
                return this.baseStream.CanRead;
            }
        }
        //
        // Summary:
        //     Gets a value indicating whether the current stream supports writing.
        //
        // Returns:
        //     true if the stream supports writing; otherwise, false.
        public override bool CanWrite
        {
            get
            {
                return this.baseStream.CanWrite;
            }
        }

        /// <summary>
        /// Gets a value indicating whether the current stream supports seeking.
        /// </summary>
        /// <returns>
        /// true if the stream supports seeking; otherwise, false.
        /// </returns>
        public override bool CanSeek
        {
            get
            {
                return this.baseStream.CanSeek;
            }
        }
        //
        // Summary:
        //     Reads a sequence of bytes from the current stream and advances the position within
        //     the stream by the number of bytes read.
        //
        // Parameters:
        //   buffer:
        //     An array of bytes. When this method returns, the buffer contains the specified
        //     byte array with the values between offset and (offset + count - 1) replaced by
        //     the bytes read from the current source.
        //
        //   offset:
        //     The zero-based byte offset in buffer at which to begin storing the data read from
        //     the current stream.
        //
        //   count:
        //     The maximum number of bytes to be read from the current stream.
        //
        // Returns:
        //     The total number of bytes read into the buffer. This can be less than the number
        //     of bytes requested if that many bytes are not currently available, or zero (0)
        //     if the end of the stream has been reached.
        //
        // Exceptions:
        //   T:System.ArgumentNullException:
        //     buffer is null.
        //
        //   T:System.ArgumentOutOfRangeException:
        //     offset or count is negative.
        //
        //   T:System.ArgumentException:
        //     The sum of offset and count is larger than the buffer length.
        //
        //   T:System.NotSupportedException:
        //     The stream does not support reading.
        //
        //   T:System.ObjectDisposedException:
        //     Methods were called after the stream was closed.
        public override int Read(byte[] buffer, int offset, int count)
        {
            // Serves what the cache has first. Any remainder is read straight from the base
            // stream, which is already positioned after the cached range. The cache is then
            // refilled from wherever that read stopped. Example: 100 bytes cached and a count of
            // 300 copy 100 from the cache and read 200 directly.
            int read = count < this.cacheLength - this.cachePosition ? count : this.cacheLength - this.cachePosition;
            Array.Copy(this.cache, this.cachePosition, buffer, offset, read);
            this.cachePosition += read;
            count -= read;
            offset += read;
            bool refill = false;

            if (count > 0)
            {
                read += this.baseStream.Read(buffer, offset, count);
                refill = true;
            }
            else if (this.cachePosition == this.cacheLength)
            {
                // When the cache is used up exactly, the next window is loaded at once so that
                // Peek and the following reads are served from memory.
                this.baseStream.Position = this.cacheOffset + this.cacheLength; // move std stream too
                refill = true;
            }

            if (refill)
            {
                this.cacheOffset = this.baseStream.Position;
                this.cachePosition = 0;
                this.cacheLength = this.baseStream.Read(this.cache, 0, this.cache.Length);
            }

            return read;
        }

        /// <summary>
        /// Reads the next byte and returns value as System.Int32.
        /// </summary>
        /// <returns>
        /// The value of next byte in the stream cast to a System.Int32 or -1 if the end of the stream was reached.
        /// </returns>
        public override int ReadByte()
        {
            if (this.cachePosition == this.cacheLength)
            {
                // The next window starts right after the old one. A fill of 0 bytes means end of
                // stream, and -1 is returned.
                this.cacheOffset += this.cacheLength;
                this.baseStream.Position = this.cacheOffset;
                this.cachePosition = 0;
                this.cacheLength = this.baseStream.Read(this.cache, 0, this.cache.Length);
            }

            if (this.cachePosition < this.cacheLength)
            {
                return this.cache[this.cachePosition++];
            }

            return -1;
        }

        //
        // Summary:
        //     Writes a sequence of bytes to the current stream and advances the current position
        //     within this stream by the number of bytes written.
        //
        // Parameters:
        //   buffer:
        //     An array of bytes. This method copies count bytes from buffer to the current stream.
        //
        //   offset:
        //     The zero-based byte offset in buffer at which to begin copying bytes to the current
        //     stream.
        //
        //   count:
        //     The number of bytes to be written to the current stream.
        //
        // Exceptions:
        //   T:System.ArgumentNullException:
        //     buffer is null.
        //
        //   T:System.ArgumentOutOfRangeException:
        //     offset or count is negative.
        //
        //   T:System.ArgumentException:
        //     offset subtracted from the buffer length is less than count.
        //
        //   T:System.IO.IOException:
        //     An I/O error occurs.
        //
        //   T:System.NotSupportedException:
        //     The stream does not support writing.
        //
        //   T:System.ObjectDisposedException:
        //     Write(System.Byte[],System.Int32,System.Int32) was called after the stream was
        //     closed.
        public override void Write(byte[] buffer, int offset, int count)
        {
            this.baseStream.Write(buffer, offset, count);
        }

        /// <summary>
        /// Writes a byte to the current position in the stream and advances the position within the stream by one byte.
        /// </summary>
        /// <param name="value">Byte to write.</param>
        /// <exception cref="IOException">I/O error occurs.</exception>
        /// <exception cref="NotSupportedException">The stream does not support writing.</exception>
        /// <exception cref="ObjectDisposedException">Methods were called after the stream was closed.</exception>
        public override void WriteByte(byte value)
        {
            this.baseStream.WriteByte(value);
        }

        /// <summary>
        /// Sets the length of the current stream.
        /// </summary>
        /// <param name="value">Length of the stream.</param>
        /// <exception cref="IOException">I/O error occurs.</exception>
        /// <exception cref="NotSupportedException">The stream does not support writing, or seeking.</exception>
        /// <exception cref="ObjectDisposedException">Methods were called after the stream was closed.</exception>
        public override void SetLength(long value)
        {
            this.baseStream.SetLength(value);
        }

        /// <summary>
        /// Clears all buffers for this stream and causes any buffered data to be written to the underlying device.
        /// </summary>
        public override void Flush()
        {
            this.baseStream.Flush();
        }

        //
        // Summary:
        //     Sets the position within the current stream.
        //
        // Parameters:
        //   offset:
        //     A byte offset relative to the origin parameter.
        //
        //   origin:
        //     A value of type System.IO.SeekOrigin indicating the reference point used to obtain
        //     the new position.
        //
        // Returns:
        //     The new position within the current stream.
        public override long Seek(long offset, SeekOrigin origin)
        {
            switch (origin)
            {
                case SeekOrigin.Begin:
                    this.Position = offset;
                    break;
                case SeekOrigin.Current:
                    this.Position += offset;
                    break;
                case SeekOrigin.End:
                    // End is relative to the length: the offset is added. Going through Position keeps
                    // the cache consistent.
                    this.Position = this.baseStream.Length + offset;
                    break;
            }

            return this.Position;
        }

        /// <summary>
        /// Reads one line including its ending: "\n", "\r\n" or a lone "\r". The loop stops once
        /// outputBuffer is full or the stream ends.
        /// </summary>
        internal int ReadLine(byte[] outputBuffer)
        {
            int index = 0;
            int value = 0;

            while ((index < outputBuffer.Length) && (value != -1))
            {
                value = this.ReadByte();
                if (value == -1)
                {
                    break;
                }

                outputBuffer[index] = (byte)value;
                index++;

                if (value == '\r')
                {
                    value = this.Peek();

                    if (value == '\n' && index < outputBuffer.Length)
                    {
                        value = this.ReadByte();
                        outputBuffer[index] = (byte)value;
                        index++;
                    }
                    else
                    {
                        // A lone '\r' ends the line; the byte after it is left for the next call.
                        value = (int)'\n';
                    }
                }

                if (value == '\n')
                {
                    break;
                }
            }

            return index;
        }

        public override int Peek()
        {
            int result = -1;

            if (this.cachePosition < this.cacheLength)
            {
                result = this.cache[this.cachePosition];
            }
            else
            {
                // Past the cache, one byte is read from the base stream and its position is
                // restored, so the window invariant still holds.
                long savedPosition = this.baseStream.Position;
                result = this.baseStream.ReadByte();

                // At end of stream ReadByte consumes nothing, so there is nothing to restore.
                if (result != -1) // -1 = end of stream
                {
                    this.baseStream.Position = savedPosition;
                }
            }

            return result;
        }
    }
}
