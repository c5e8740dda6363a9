namespace Mivoza.Pdf.Pcl {
    using System;

    /// <summary>
    /// Computes a one-shot 32-byte SHA-256 digest through ComputeHash.
    /// </summary>
    internal class Sha256Digest : MessageDigest {
        #region Constants
        
        private const int DigestLength = 32;

        #endregion

        #region Constructor: Internal

        internal Sha256Digest() {
            Reset();
        }

        #endregion

        #region Fields: Private

        /// <summary>
        /// The 64 SHA-256 round constants, one per round, indexed by b in ProcessBlock.
        /// </summary>
        private static readonly uint[] roundConstants = {
            0x428a2f98, 0x71374491, 0xb5c0fbcf, 0xe9b5dba5, 0x3956c25b, 0x59f111f1, 0x923f82a4, 0xab1c5ed5,
            0xd807aa98, 0x12835b01, 0x243185be, 0x550c7dc3, 0x72be5d74, 0x80deb1fe, 0x9bdc06a7, 0xc19bf174,
            0xe49b69c1, 0xefbe4786, 0x0fc19dc6, 0x240ca1cc, 0x2de92c6f, 0x4a7484aa, 0x5cb0a9dc, 0x76f988da,
            0x983e5152, 0xa831c66d, 0xb00327c8, 0xbf597fc7, 0xc6e00bf3, 0xd5a79147, 0x06ca6351, 0x14292967,
            0x27b70a85, 0x2e1b2138, 0x4d2c6dfc, 0x53380d13, 0x650a7354, 0x766a0abb, 0x81c2c92e, 0x92722c85,
            0xa2bfe8a1, 0xa81a664b, 0xc24b8b70, 0xc76c51a3, 0xd192e819, 0xd6990624, 0xf40e3585, 0x106aa070,
            0x19a4c116, 0x1e376c08, 0x2748774c, 0x34b0bcb5, 0x391c0cb3, 0x4ed8aa4a, 0x5b9cca4f, 0x682e6ff3,
            0x748f82ee, 0x78a5636f, 0x84c87814, 0x8cc70208, 0x90befffa, 0xa4506ceb, 0xbef9a3f7, 0xc67178f2,
        };

        private uint h0;
        private uint h1;
        private uint h2;
        private uint h3;
        private uint h4;
        private uint h5;
        private uint h6;
        private uint h7;
        private uint[] words;
        private int wordOffset;
        private byte[] wordBuffer;
        private int bufferOffset;
        private long byteCount;

        #endregion

        /// <summary>
        /// Restores the initial hash values and clears the counters. The word and buffer arrays are
        /// reallocated on every call.
        /// </summary>
        void Reset() {
            wordBuffer = new byte[4];
            words = new uint[64];

            h0 = 0x6A09E667u;
            h1 = 0xBB67AE85u;
            h2 = 0x3C6EF372u;
            h3 = 0xA54FF53Au;
            h4 = 0x510E527Fu;
            h5 = 0x9B05688Cu;
            h6 = 0x1F83D9ABu;
            h7 = 0x5BE0CD19u;

            wordOffset = 0;
            bufferOffset = 0;
            byteCount = 0;
        }

        /// <summary>
        /// Reset runs first, so each call hashes only data[offset..offset+count) and the instance
        /// can be reused.
        /// </summary>
        internal override byte[] ComputeHash(byte[] data, int offset, int count) {
            byte[] r = new byte[DigestLength];

            Reset();

            Update(data, offset, count);

            DoFinal(r, 0);

            return r;
        }

        /// <summary>
        /// Reads four bytes big-endian; the first byte becomes the top bits.
        /// </summary>
        private uint ReadUInt32(byte[] buffer, int offset) {
            uint r = ((uint)(buffer[offset]) << 24);
            r |= ((uint)(buffer[offset + 1]) << 16);
            r |= ((uint)(buffer[offset + 2]) << 8);
            r |= (buffer[offset + 3]);

            return r;
        }

        /// <summary>
        /// Writes value big-endian into four bytes starting at offset.
        /// </summary>
        internal void WriteUInt32(uint value, byte[] buffer, int offset) {
            buffer[offset    ] = (byte)(value >> 24);
            buffer[offset + 1] = (byte)(value >> 16);
            buffer[offset + 2] = (byte)(value >> 8);
            buffer[offset + 3] = (byte)(value);
        }

        /// <summary>
        /// Bytes collect in a 4-byte buffer until a whole word can be loaded. byteCount counts
        /// every byte fed in.
        /// </summary>
        private void Update(byte value) {
            wordBuffer[bufferOffset++] = value;

            if(bufferOffset == wordBuffer.Length) {
                ProcessWord(wordBuffer, 0);
                bufferOffset = 0;
            }

            byteCount++;
        }

        private void Update(byte[] data, int offset, int count) {
            // Drains any partly filled word first, so the whole-word loop below stays
            // word-aligned.
            while(bufferOffset != 0 && count > 0) {
                Update(data[offset]);
                offset++;
                count--;
            }

            // Whole words go straight from data. The strict > sends the last full word through the
            // byte path, which gives the same result.
            while(count > wordBuffer.Length) {
                ProcessWord(data, offset);
                offset += wordBuffer.Length;
                count -= wordBuffer.Length;
                byteCount += wordBuffer.Length;
            }

            while(count > 0) {
                Update(data[offset]);
                offset++;
                count--;
            }
        }

        /// <summary>
        /// The bit length is taken before the padding bytes are counted. For example, 3 input bytes
        /// give l = 24. Then a 0x80 marker is added, followed by zeros up to a word boundary.
        /// </summary>
        private void Finish() {
            long l = byteCount << 3;

            Update((byte)128);

            while(bufferOffset != 0) Update((byte)0);

            ProcessLength(l);

            ProcessBlock();
        }

        private void ProcessWord(byte[] buffer, int offset) {
            words[wordOffset] = ReadUInt32(buffer, offset);

            // Sixteen 32-bit words make one 64-byte block.
            if(++wordOffset == 16) ProcessBlock();
        }

        private void ProcessLength(long bitLength) {
            // With more than 14 words filled there is no room for the two length words. The block
            // is flushed, and the length goes into a fresh, zeroed block.
            if(wordOffset > 14) ProcessBlock();

            words[14] = (uint)(bitLength >> 32);
            words[15] = (uint)bitLength;
        }

        private int DoFinal(byte[] output, int offset) {
            Finish();

            WriteUInt32(h0, output, offset     );
            WriteUInt32(h1, output, offset +  4);
            WriteUInt32(h2, output, offset +  8);
            WriteUInt32(h3, output, offset + 12);
            WriteUInt32(h4, output, offset + 16);
            WriteUInt32(h5, output, offset + 20);
            WriteUInt32(h6, output, offset + 24);
            WriteUInt32(h7, output, offset + 28);

            return DigestLength;
        }

        private void ProcessBlock() {
            // Expands the 16 input words into the 64-word schedule.
            for(int i = 16; i <= 63; i++) words[i] = SmallSigma1(words[i - 2]) + words[i - 7] + SmallSigma0(words[i - 15]) + words[i - 16];

            uint v0 = h0;
            uint v1 = h1;
            uint v2 = h2;
            uint v3 = h3;
            uint v4 = h4;
            uint v5 = h5;
            uint v6 = h6;
            uint v7 = h7;

            int b = 0;
            // 8 passes of 8 unrolled rounds give 64 rounds. The variables rotate roles instead of
            // being shifted.
            for(int i = 0; i < 8; i++) {
                v7 += Sigma1Ch(v4, v5, v6) + roundConstants[b] + words[b++];
                v3 += v7;
                v7 += Sigma0Maj(v0, v1, v2);

                v6 += Sigma1Ch(v3, v4, v5) + roundConstants[b] + words[b++];
                v2 += v6;
                v6 += Sigma0Maj(v7, v0, v1);

                v5 += Sigma1Ch(v2, v3, v4) + roundConstants[b] + words[b++];
                v1 += v5;
                v5 += Sigma0Maj(v6, v7, v0);

                v4 += Sigma1Ch(v1, v2, v3) + roundConstants[b] + words[b++];
                v0 += v4;
                v4 += Sigma0Maj(v5, v6, v7);

                v3 += Sigma1Ch(v0, v1, v2) + roundConstants[b] + words[b++];
                v7 += v3;
                v3 += Sigma0Maj(v4, v5, v6);

                v2 += Sigma1Ch(v7, v0, v1) + roundConstants[b] + words[b++];
                v6 += v2;
                v2 += Sigma0Maj(v3, v4, v5);

                v1 += Sigma1Ch(v6, v7, v0) + roundConstants[b] + words[b++];
                v5 += v1;
                v1 += Sigma0Maj(v2, v3, v4);

                v0 += Sigma1Ch(v5, v6, v7) + roundConstants[b] + words[b++];
                v4 += v0;
                v0 += Sigma0Maj(v1, v2, v3);
            }

            h0 += v0;
            h1 += v1;
            h2 += v2;
            h3 += v3;
            h4 += v4;
            h5 += v5;
            h6 += v6;
            h7 += v7;

            wordOffset = 0;
            // Only words 0..15 are cleared, because 16..63 are recomputed for every block. Padding
            // relies on the unused input words being zero.
            Array.Clear(words, 0, 16);
        }

        private static uint Sigma1Ch(uint x, uint y, uint z) {
            return ((x >> 6 | x << 26) ^ (x >> 11 | x << 21) ^ (x >> 25 | x << 7)) + ((x & y) ^ (~x & z));
        }

        private static uint Sigma0Maj(uint x, uint y, uint z) {
            return ((x >> 2 | x << 30) ^ (x >> 13 | x << 19) ^ (x >> 22 | x << 10)) + ((x & y) ^ (x & z) ^ (y & z));
        }

        private static uint SmallSigma0(uint x) {
            return (x >> 7 | x << 25) ^ (x >> 18 | x << 14) ^ (x >> 3);
        }

        private static uint SmallSigma1(uint x) {
            return (x >> 17 | x << 15) ^ (x >> 19 | x << 13) ^ (x >> 10);
        }
    }
}
