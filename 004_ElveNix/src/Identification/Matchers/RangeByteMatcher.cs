using System.Collections.Generic;
using System.IO;
using ElveNix.IO;

namespace ElveNix.Identification.Matchers
{
    /// <summary>
    /// Provides file type matching based on byte an exact match within a given range.
    /// This is useful in the scenario where we can't match on exact starting index, for
    /// example in the PDF scenarios where FileName extension starts within 1019 bytes.
    /// </summary>
    public class RangeByteMatcher : ByteMatcherBase
    {
        /// <summary>
        /// Its start index is ignored, because the loop below sets the position before each call.
        /// </summary>
        private ExactByteMatcher _internalMatcher;
        private int _maximumStartIndex;

        public RangeByteMatcher(IEnumerable<byte> bytes, int startIndex, int maximumStartIndex)
        {
            _internalMatcher = new ExactByteMatcher(bytes, startIndex);
            _maximumStartIndex = maximumStartIndex;
        }

        protected override bool Matches(Stream stream)
        {
            // Tries every offset below the maximum, so maximumStartIndex 1019 tests offsets 0 to
            // 1018.
            for (int i = 0; i < _maximumStartIndex; i++)
            {
                stream.Position = i;
                // resetPosition is false so the inner matcher reads from offset i rather than
                // rewinding to 0.
                if(_internalMatcher.Matches(stream, resetPosition: false))
                {
                    return true;
                }
            }

            return false;
        }

        protected override bool Matches(byte[] bytes)
        {
            using (var memoryStream = StreamManagerSingleton.Instance.GetStream(nameof(RangeByteMatcher), bytes, 0, bytes.Length))
            {
                return Matches(memoryStream);
            }
        }
    }
}
