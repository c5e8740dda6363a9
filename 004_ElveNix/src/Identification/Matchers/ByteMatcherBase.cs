using System;
using System.IO;

namespace ElveNix.Identification.Matchers
{
    /// <summary>
    /// Provides an abstract base class for file type matching based on byte signatures.
    /// </summary>
    public abstract class ByteMatcherBase
    {
        /// <summary>
        /// A stream not at position 0 must be able to seek, because it is either rewound or
        /// repositioned by the matcher.
        /// </summary>
        public bool Matches(Stream stream, bool resetPosition = true)
        {
            if (stream == null)
                throw new ArgumentNullException(nameof(stream));

            // When resetPosition is false, matching starts from the current position.
            if (!stream.CanRead || (stream.Position != 0 && !stream.CanSeek))
                throw new ArgumentException("File contents must be a readable stream", nameof(stream));

            if ((stream.Position != 0) && resetPosition)
                stream.Seek(0, SeekOrigin.Begin);

            return Matches(stream);
        }

        /// <summary>
        /// resetPosition has no effect here, because each match wraps the array in a new stream at
        /// position 0.
        /// </summary>
        public bool Matches(byte[] bytes, bool resetPosition = true)
        {
            if (bytes == null)
                throw new ArgumentNullException(nameof(bytes));

            return Matches(bytes);
        }

        /// <summary>
        /// Returns whether the stream signature matches the signature defined by the current type.
        /// </summary>
        protected abstract bool Matches(Stream stream);

        /// <summary>
        /// Subclasses match an array by wrapping it in a pooled stream.
        /// </summary>
        protected abstract bool Matches(byte[] bytes);
    }
}
