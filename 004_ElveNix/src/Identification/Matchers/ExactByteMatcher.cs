/*
 * Matches a fixed byte sequence at a fixed offset, reading through a pooled stream when given a
 * byte array.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ElveNix.IO;

namespace ElveNix.Identification.Matchers
{
    /// <summary>
    /// Provides file type matching based on byte an exact match at a given index..
    /// </summary>
    public class ExactByteMatcher : ByteMatcherBase
    {
        private readonly byte[] _bytes;
        private readonly int _startIndex;

        public ExactByteMatcher(IEnumerable<byte> bytes, int startIndex)
        {
            _bytes = bytes.ToArray();
            _startIndex = startIndex;
        }
        /// <summary>
        /// A start index of 0 leaves the position alone, so RangeByteMatcher can place the stream
        /// at 5 and a four-byte signature is then compared against bytes 5 to 8. Reads past the end
        /// return -1, which never equals a byte, so short input fails.
        /// </summary>
        protected override bool Matches(Stream stream)
        {
            if (_startIndex > 0)
            {
                stream.Position = _startIndex;
            }

            foreach (byte currentByte in _bytes)
            {
                if (stream.ReadByte() != currentByte) return false;
            }

            return true;
        }

        protected override bool Matches(byte[] bytes)
        {
            // The pooled stream is disposed after the check, which returns its buffers to the
            // shared manager.
            using (var memoryStream = StreamManagerSingleton.Instance.GetStream(nameof(ExactByteMatcher), bytes, 0, bytes.Length))
            {
                return Matches(memoryStream);
            }
        }
    }
}
