namespace Mivoza.Pdf.Pcl
{
    using System;
    using System.IO;

    /// <summary>
    /// Implements <see cref="Stream" />.
    /// </summary>
    internal class StreamRegion : Stream
    {
        /// <summary>
        /// Stream to wrap.
        /// </summary>
        private Stream baseStream;

        /// <summary>
        /// Position.
        /// </summary>
        private long position;

        /// <summary>
        /// Offset.
        /// </summary>
        private long offset;

        /// <summary>
        /// Length.
        /// </summary>
        private long length;

        /// <summary>
        /// Initializes new instance of <see cref="StreamRegion" />.
        /// </summary>
        /// <param name="stream">Stream to wrap.</param>
        /// <param name="length">Length.</param>
        internal StreamRegion(Stream stream, long length)
        {
            // Read-only window of length bytes over the base stream, starting where it stood when
            // wrapped. Read and ReadByte use the base stream's current position, so nothing else
            // may move it between calls.
            this.baseStream = stream;
            // The length is taken as given and not checked against the base stream.
            this.length = length;
            this.position = 0;
            this.offset = stream.Position;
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
                return this.length;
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
                return this.position;
            }

            set
            {
                // Equal values and values at or past Length are ignored. The base stream is moved
                // to the matching absolute position, offset + value.
                if (value != this.Position && value < this.length)
                {
                    this.position = value;
                    this.baseStream.Seek(this.offset + this.position, SeekOrigin.Begin);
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
            // Reads are cut at the window end: length 100, position 90 and count 50 read at most
            // 10.
            if (this.position + count > this.length)
            {
                count = (int)(this.length - this.position);
            }

            int read = this.baseStream.Read(buffer, offset, count);
            this.position += read;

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
            // At the window end -1 is returned without touching the base stream.
            if (this.position < this.length)
            {
                this.position++;
                return this.baseStream.ReadByte();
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
        public override void SetLength(long value)
        {
            // Only the window size changes; the base stream is untouched.
            this.length = value;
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
                    // End is relative to Length: the offset is added. The result goes through
                    // Position, so values at or past Length are ignored.
                    this.Position = this.length + offset;
                    break;
            }

            return this.Position;
        }
    }
}
