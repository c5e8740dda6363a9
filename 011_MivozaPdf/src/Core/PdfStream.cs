namespace Mivoza.Pdf.Core
{
    using System;
    using System.IO;

    /// <summary>
    /// Represents a stream of PDF data.
    /// </summary>
    public abstract class PdfStream : System.IO.Stream
    {
        /// <summary>
        /// Initializes new instance of <see cref="PdfStream" />.
        /// </summary>
        public PdfStream()
        {
        }

        //
        // Summary:
        //     Reads the next byte from the current stream without advancing the position.
        //
        // Returns:
        //     Next byte value or -1 if there is no byte to read.
        public virtual int Peek()
        {
            // The base version reports -1, the same as end of stream. Streams that can look ahead
            // override it.
            return -1;
        }

        //
        // Summary:
        //     Writes the stream contents to another stream.
        //
        // Parameters:
        //   stream:
        //     The stream to write this stream to.
        public virtual void WriteTo(Stream stream)
        {
        }

        /// <summary>
        /// Clones this instance of <see cref="PdfStream" />.
        /// </summary>
        /// <returns>Cloned instance.</returns>
        public virtual PdfStream Clone()
        {
            // Only streams that override this support cloning.
            throw new NotSupportedException();
        }
    }
}
