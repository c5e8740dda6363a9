/*
 * Input bytes are packed big-endian into 64-bit words, and every 16 words (one 128-byte block) are
 * mixed by ProcessBlock into the chaining values h0..h7. Update can be called any number of times
 * and keeps partial words and partial blocks across calls in wordBuffer, words, wordOffset and
 * bufferOffset. DoFinal runs Finish, which pads the message and appends a 128-bit bit length. It
 * then writes 48 or 64 bytes of chaining values and calls Reset, so the same instance is ready for
 * a new message. ComputeHash wraps one Update and one DoFinal, so the required order is construct,
 * update, then finalize.
 */
namespace Mivoza.Pdf.Pcl {
    using System;

    /// <summary>
    /// Computes SHA-384 or SHA-512, chosen by the bit length passed to the constructor.
    /// </summary>
    internal class Sha512Digest : MessageDigest {
        /// <summary>
        /// Chooses the initial chaining values in Reset and how many words DoFinal writes.
        /// ComputeHash also uses it to size the output array.
        /// </summary>
        protected int bitLength;

        /// <summary>
        /// The 80 SHA-512 round constants, shared by both output sizes.
        /// </summary>
        private static readonly ulong[] roundConstants = {
            0x428a2f98d728ae22uL, 0x7137449123ef65cduL, 0xb5c0fbcfec4d3b2fuL, 0xe9b5dba58189dbbcuL,
            0x3956c25bf348b538uL, 0x59f111f1b605d019uL, 0x923f82a4af194f9buL, 0xab1c5ed5da6d8118uL,
            0xd807aa98a3030242uL, 0x12835b0145706fbeuL, 0x243185be4ee4b28cuL, 0x550c7dc3d5ffb4e2uL,
            0x72be5d74f27b896fuL, 0x80deb1fe3b1696b1uL, 0x9bdc06a725c71235uL, 0xc19bf174cf692694uL,
            0xe49b69c19ef14ad2uL, 0xefbe4786384f25e3uL, 0x0fc19dc68b8cd5b5uL, 0x240ca1cc77ac9c65uL,
            0x2de92c6f592b0275uL, 0x4a7484aa6ea6e483uL, 0x5cb0a9dcbd41fbd4uL, 0x76f988da831153b5uL,
            0x983e5152ee66dfabuL, 0xa831c66d2db43210uL, 0xb00327c898fb213fuL, 0xbf597fc7beef0ee4uL,
            0xc6e00bf33da88fc2uL, 0xd5a79147930aa725uL, 0x06ca6351e003826fuL, 0x142929670a0e6e70uL,
            0x27b70a8546d22ffcuL, 0x2e1b21385c26c926uL, 0x4d2c6dfc5ac42aeduL, 0x53380d139d95b3dfuL,
            0x650a73548baf63deuL, 0x766a0abb3c77b2a8uL, 0x81c2c92e47edaee6uL, 0x92722c851482353buL,
            0xa2bfe8a14cf10364uL, 0xa81a664bbc423001uL, 0xc24b8b70d0f89791uL, 0xc76c51a30654be30uL,
            0xd192e819d6ef5218uL, 0xd69906245565a910uL, 0xf40e35855771202auL, 0x106aa07032bbd1b8uL,
            0x19a4c116b8d2d0c8uL, 0x1e376c085141ab53uL, 0x2748774cdf8eeb99uL, 0x34b0bcb5e19b48a8uL,
            0x391c0cb3c5c95a63uL, 0x4ed8aa4ae3418acbuL, 0x5b9cca4f7763e373uL, 0x682e6ff3d6b2b8a3uL,
            0x748f82ee5defb2fcuL, 0x78a5636f43172f60uL, 0x84c87814a1f0ab72uL, 0x8cc702081a6439ecuL,
            0x90befffa23631e28uL, 0xa4506cebde82bde9uL, 0xbef9a3f7b2c67915uL, 0xc67178f2e372532buL,
            0xca273eceea26619cuL, 0xd186b8c721c0c207uL, 0xeada7dd6cde0eb1euL, 0xf57d4f7fee6ed178uL,
            0x06f067aa72176fbauL, 0x0a637dc5a2c898a6uL, 0x113f9804bef90daeuL, 0x1b710b35131c471buL,
            0x28db77f523047d84uL, 0x32caab7b40c72493uL, 0x3c9ebe0a15c9bebcuL, 0x431d67c49c100d4cuL,
            0x4cc5d4becb3e42b6uL, 0x597f299cfc657e2auL, 0x5fcb6fab3ad6faecuL, 0x6c44198c4a475817uL,
        };

        /// <summary>
        /// Holds the bytes of a word that is not yet complete between Update calls. Its length of 8
        /// sets the word size used by every loop in Update and Finish.
        /// </summary>
        private byte[] wordBuffer;
        /// <summary>
        /// Counts the input words filled in the current block, from 0 to 15. Reaching 16 triggers
        /// ProcessBlock, which sets it back to 0.
        /// </summary>
        private int wordOffset;
        /// <summary>
        /// Entries 0..15 hold the current block's input and 16..79 hold the message schedule. It is
        /// created at declaration, before the constructor body, so Reset can clear it.
        /// </summary>
        private ulong[] words = new ulong[80];
        /// <summary>
        /// Counts how many bytes of wordBuffer are filled, from 0 to 7 between calls. A value of 0
        /// means the input so far ends on a word boundary.
        /// </summary>
        private int bufferOffset;
        /// <summary>
        /// lowByteCount is kept below 2^61 so that &lt;&lt; 3 cannot overflow. Each carried 2^61
        /// bytes is 2^64 bits, so highByteCount holds the upper 64 bits of the bit length.
        /// </summary>
        private long lowByteCount;
        /// <summary>
        /// Only the carries in Finish and ProcessBlock raise this, and Finish writes it unshifted
        /// into words[14].
        /// </summary>
        private long highByteCount;

        /// <summary>
        /// Running chaining values. Each ProcessBlock adds its round results to them, and DoFinal
        /// serializes them.
        /// </summary>
        internal ulong h0;
        internal ulong h1;
        internal ulong h2;
        internal ulong h3;
        internal ulong h4;
        internal ulong h5;
        internal ulong h6;
        internal ulong h7;

        /// <summary>
        /// Only 384 and 512 set chaining values in Reset. ComputeHash returns bitLength / 8
        /// bytes, so 48 or 64.
        /// </summary>
        internal Sha512Digest(int bitLength) {
            this.bitLength = bitLength;
            // The buffer has to exist before Reset runs, because Reset clears it.
            wordBuffer = new byte[8];

            Reset();
        }

        /// <summary>
        /// Bytes already fed through Update are included. DoFinal resets the state
        /// afterwards.
        /// </summary>
        internal override byte[] ComputeHash(byte[] data, int offset, int count) {
            // For 512 this gives 64 bytes and for 384 it gives 48.
            byte[] size = new byte[this.bitLength / 8];

            Update(data, offset, count);

            // Pads and writes the digest into size, then resets the instance for the next message.
            DoFinal(size, 0);

            return size;
        }

        /// <summary>
        /// Reads eight bytes big-endian as two 32-bit halves.
        /// </summary>
        internal ulong ReadUInt64(byte[] buffer, int offset) {
            uint iHigh = ((uint)(buffer[offset]) << 24);
            iHigh |= ((uint)(buffer[offset + 1])<< 16);
            iHigh |= ((uint)(buffer[offset + 2]) << 8);
            iHigh |= (buffer[offset + 3]);

            uint iLow = ((uint)(buffer[offset + 4]) << 24);
            iLow |= ((uint)(buffer[offset + 5]) << 16);
            iLow |= ((uint)(buffer[offset + 6]) << 8);
            iLow |= (buffer[offset + 7]);
            // Joins the halves so that the first byte becomes the top 8 bits. For example, bytes
            // 01 through 08 give 0x0102030405060708.
            return ((ulong)iHigh << 32) | (ulong)iLow;
        }

        /// <summary>
        /// Writes value big-endian into eight bytes.
        /// </summary>
        internal void WriteUInt64(ulong value, byte[] buffer, int offset) {
            buffer[offset    ] = (byte)(value >> 56);
            buffer[offset + 1] = (byte)(value >> 48);
            buffer[offset + 2] = (byte)(value >> 40);
            buffer[offset + 3] = (byte)(value >> 32);
            buffer[offset + 4] = (byte)(value >> 24);
            buffer[offset + 5] = (byte)(value >> 16);
            buffer[offset + 6] = (byte)(value >> 8);
            buffer[offset + 7] = (byte)(value);
        }

        /// <summary>
        /// Follows the same three-phase pattern as the SHA-256 Update. Here words are 8 bytes, and
        /// 16 of them make one 128-byte block.
        /// </summary>
        internal void Update(byte[] data, int offset, int count) {
            // Fills a partly filled word byte by byte until it is complete, so the whole-word loop
            // starts word-aligned.
            while(bufferOffset != 0 && count > 0) {
                wordBuffer[bufferOffset++] = data[offset];

                if(bufferOffset == wordBuffer.Length) {
                    words[wordOffset] = ReadUInt64(wordBuffer, 0);

                    if(++wordOffset == 16) ProcessBlock();

                    bufferOffset = 0;
                }

                lowByteCount++;

                offset++;
                count--;
            }

            // The strict > sends an exact final 8 bytes through the byte loop instead. With 16
            // bytes and an empty buffer, one word is read here and the last 8 complete a word in
            // the loop below.
            while(count > wordBuffer.Length) {
                words[wordOffset] = ReadUInt64(data, offset);

                if(++wordOffset == 16) ProcessBlock();

                offset += wordBuffer.Length;
                count -= wordBuffer.Length;
                // Over very long input this can pass 2^61, and the carry in ProcessBlock or Finish
                // folds the excess into highByteCount.
                lowByteCount += wordBuffer.Length;
            }

            // Buffers the remaining tail bytes. A partial word stays in wordBuffer for the next
            // Update or for Finish.
            while(count > 0) {
                wordBuffer[bufferOffset++] = data[offset];

                if(bufferOffset == wordBuffer.Length) {
                    words[wordOffset] = ReadUInt64(wordBuffer, 0);

                    if(++wordOffset == 16) ProcessBlock();

                    bufferOffset = 0;
                }

                lowByteCount++;

                offset++;
                count--;
            }
        }

        internal void Finish() {
            // This is the same carry as in ProcessBlock, and it is needed here too because the
            // last bytes may not have triggered a block. For example, 2^61 + 5 bytes leaves
            // highByteCount 1 and lowByteCount 5, so l is 40.
            if(lowByteCount > 0x1FFFFFFFFFFFFFFFL) {
                highByteCount += lowByteCount >> 61;
                lowByteCount &= 0x1FFFFFFFFFFFFFFFL;
            }

            // The length is captured before the marker and zero bytes are counted. Words 14 and 15
            // then carry a 128-bit bit length.
            long l = lowByteCount << 3;
            long l1 = highByteCount;

            // Finish is only entered with bufferOffset between 0 and 7, so the marker always fits.
            wordBuffer[bufferOffset++] = 0x80;

            if(bufferOffset == wordBuffer.Length) {
                words[wordOffset] = ReadUInt64(wordBuffer, 0);

                if(++wordOffset == 16) ProcessBlock();

                bufferOffset = 0;
            }

            // The marker and zero bytes are counted, but l has already been captured, so they do
            // not change the encoded length.
            lowByteCount += 1;

            // Pads with zeros to the next word boundary. With 3 bytes buffered, the marker makes
            // 4, and four zeros then complete the word.
            while(bufferOffset != 0) {
                wordBuffer[bufferOffset++] = 0x0;

                if(bufferOffset == wordBuffer.Length) {
                    words[wordOffset] = ReadUInt64(wordBuffer, 0);

                    if(++wordOffset == 16) ProcessBlock();

                    bufferOffset = 0;
                }

                lowByteCount += 1;
            }

            // If words 14 and 15 are not free, they go into an extra, otherwise zero block.
            if(wordOffset > 14) ProcessBlock();

            // The high half of the length goes in word 14 and the low half in word 15. A 3-byte
            // message leaves wordOffset at 1, so words[15] = 24 fits in the same block.
            words[14] = (ulong)(l1);
            words[15] = (ulong)(l);
            // Compresses the final block. Afterward wordOffset is 0 and input words 0..15 are
            // zero.
            ProcessBlock();
        }

        /// <summary>
        /// Clears all buffered state and loads the initial values for the chosen size. Any other
        /// size leaves the chaining values untouched.
        /// </summary>
        internal void Reset() {
            wordOffset = 0;

            // Clears the schedule words as well as the input words, so no data from a previous
            // message remains.
            Array.Clear(words, 0, words.Length);

            lowByteCount = 0;
            highByteCount = 0;
            bufferOffset = 0;
            Array.Clear(wordBuffer, 0, wordBuffer.Length);

            // Other sizes leave the chaining values unchanged, which for a new instance means
            // zero.
            if(384 == bitLength) {
                h0 = 0xcbbb9d5dc1059ed8uL;
                h1 = 0x629a292a367cd507uL;
                h2 = 0x9159015a3070dd17uL;
                h3 = 0x152fecd8f70e5939uL;
                h4 = 0x67332667ffc00b31uL;
                h5 = 0x8eb44a8768581511uL;
                h6 = 0xdb0c2e0d64f98fa7uL;
                h7 = 0x47b5481dbefa4fa4uL;
            }
            else if(512 == bitLength) {
                h0 = 0x6a09e667f3bcc908uL;
                h1 = 0xbb67ae8584caa73buL;
                h2 = 0x3c6ef372fe94f82buL;
                h3 = 0xa54ff53a5f1d36f1uL;
                h4 = 0x510e527fade682d1uL;
                h5 = 0x9b05688c2b3e6c1fuL;
                h6 = 0x1f83d9abfb41bd6buL;
                h7 = 0x5be0cd19137e2179uL;
            }
        }

        private void ProcessBlock() {
            // Checked once per 128-byte block, which keeps lowByteCount near 61 bits on long
            // streams instead of letting it grow until Finish.
            if(lowByteCount > 0x1FFFFFFFFFFFFFFFL) {
                highByteCount += lowByteCount >> 61;
                lowByteCount &= 0x1FFFFFFFFFFFFFFFL;
            }

            // Expands the 16 input words to the 80-word schedule.
            for(int i = 16; i <= 79; i++) words[i] = ((words[i - 2] << 45 | words[i - 2] >> 19) ^ (words[i - 2] << 3 | words[i - 2] >> 61) ^ (words[i - 2] >> 6)) + words[i - 7] + ((words[i - 15] << 63 | words[i - 15] >> 1) ^ (words[i - 15] << 56 | words[i - 15] >> 8) ^ (words[i - 15] >> 7)) + words[i - 16];

            // These are working copies. The chaining values change only after all 80 rounds, when
            // each copy is added back.
            ulong v0 = h0;
            ulong v1 = h1;
            ulong v2 = h2;
            ulong v3 = h3;
            ulong v4 = h4;
            ulong v5 = h5;
            ulong v6 = h6;
            ulong v7 = h7;

            // b steps from 0 to 79 and indexes the round constants and the schedule with the same
            // value in each round.
            int b = 0;
            // 10 passes of 8 unrolled rounds give 80 rounds.
            for(int i = 0; i < 10; i++) {
                // Each pair such as v4 << 50 | v4 >> 14 is a 64-bit rotate right by 14. The first
                // line adds Sigma1(e), Ch(e,f,g), the constant and the schedule word, the second
                // adds that to d, and the third adds Sigma0(a) and Maj(a,b,c).
                v7 += ((v4 << 50 | v4 >> 14) ^ (v4 << 46 | v4 >> 18) ^ (v4 << 23 | v4 >> 41)) + ((v4 & v5) ^ (~v4 & v6)) + roundConstants[b] + words[b++];
                v3 += v7;
                v7 += ((v0 << 36 | v0 >> 28) ^ (v0 << 30 | v0 >> 34) ^ (v0 << 25 | v0 >> 39)) + ((v0 & v1) ^ (v0 & v2) ^ (v1 & v2));

                // The roles move down by one variable each round, so after 8 rounds every variable
                // is back in its starting role.
                v6 += ((v3 << 50 | v3 >> 14) ^ (v3 << 46 | v3 >> 18) ^ (v3 << 23 | v3 >> 41)) + ((v3 & v4) ^ (~v3 & v5)) + roundConstants[b] + words[b++];
                v2 += v6;
                v6 += ((v7 << 36 | v7 >> 28) ^ (v7 << 30 | v7 >> 34) ^ (v7 << 25 | v7 >> 39)) + ((v7 & v0) ^ (v7 & v1) ^ (v0 & v1));

                v5 += ((v2 << 50 | v2 >> 14) ^ (v2 << 46 | v2 >> 18) ^ (v2 << 23 | v2 >> 41)) + ((v2 & v3) ^ (~v2 & v4)) + roundConstants[b] + words[b++];
                v1 += v5;
                v5 += ((v6 << 36 | v6 >> 28) ^ (v6 << 30 | v6 >> 34) ^ (v6 << 25 | v6 >> 39)) + ((v6 & v7) ^ (v6 & v0) ^ (v7 & v0));

                v4 += ((v1 << 50 | v1 >> 14) ^ (v1 << 46 | v1 >> 18) ^ (v1 << 23 | v1 >> 41)) + ((v1 & v2) ^ (~v1 & v3)) + roundConstants[b] + words[b++];
                v0 += v4;
                v4 += ((v5 << 36 | v5 >> 28) ^ (v5 << 30 | v5 >> 34) ^ (v5 << 25 | v5 >> 39)) + ((v5 & v6) ^ (v5 & v7) ^ (v6 & v7));

                v3 += ((v0 << 50 | v0 >> 14) ^ (v0 << 46 | v0 >> 18) ^ (v0 << 23 | v0 >> 41)) + ((v0 & v1) ^ (~v0 & v2)) + roundConstants[b] + words[b++];
                v7 += v3;
                v3 += ((v4 << 36 | v4 >> 28) ^ (v4 << 30 | v4 >> 34) ^ (v4 << 25 | v4 >> 39)) + ((v4 & v5) ^ (v4 & v6) ^ (v5 & v6));

                v2 += ((v7 << 50 | v7 >> 14) ^ (v7 << 46 | v7 >> 18) ^ (v7 << 23 | v7 >> 41)) + ((v7 & v0) ^ (~v7 & v1)) + roundConstants[b] + words[b++];
                v6 += v2;
                v2 += ((v3 << 36 | v3 >> 28) ^ (v3 << 30 | v3 >> 34) ^ (v3 << 25 | v3 >> 39)) + ((v3 & v4) ^ (v3 & v5) ^ (v4 & v5));

                v1 += ((v6 << 50 | v6 >> 14) ^ (v6 << 46 | v6 >> 18) ^ (v6 << 23 | v6 >> 41)) + ((v6 & v7) ^ (~v6 & v0)) + roundConstants[b] + words[b++];
                v5 += v1;
                v1 += ((v2 << 36 | v2 >> 28) ^ (v2 << 30 | v2 >> 34) ^ (v2 << 25 | v2 >> 39)) + ((v2 & v3) ^ (v2 & v4) ^ (v3 & v4));

                v0 += ((v5 << 50 | v5 >> 14) ^ (v5 << 46 | v5 >> 18) ^ (v5 << 23 | v5 >> 41)) + ((v5 & v6) ^ (~v5 & v7)) + roundConstants[b] + words[b++];
                v4 += v0;
                v0 += ((v1 << 36 | v1 >> 28) ^ (v1 << 30 | v1 >> 34) ^ (v1 << 25 | v1 >> 39)) + ((v1 & v2) ^ (v1 & v3) ^ (v2 & v3));
            }

            // Feed-forward step, which adds the block's result to the running state.
            h0 += v0;
            h1 += v1;
            h2 += v2;
            h3 += v3;
            h4 += v4;
            h5 += v5;
            h6 += v6;
            h7 += v7;

            wordOffset = 0;
            // Only the input words are cleared, because the schedule is recomputed for every block
            // and Finish relies on unfilled input words being zero.
            Array.Clear(words, 0, 16);
        }

        /// <summary>
        /// output needs 48 bytes of room starting at offset for SHA-384 and 64 bytes for SHA-512.
        /// </summary>
        internal void DoFinal(byte[] output, int offset) {
            Finish();

            WriteUInt64(h0, output, offset);
            WriteUInt64(h1, output, offset + 8);
            WriteUInt64(h2, output, offset + 16);
            WriteUInt64(h3, output, offset + 24);
            WriteUInt64(h4, output, offset + 32);
            WriteUInt64(h5, output, offset + 40);

            // SHA-384 keeps only the first six 64-bit words, which is 48 bytes.
            if(512 == bitLength) {
                // The last two words are written only for 512, which gives 64 bytes in all.
                WriteUInt64(h6, output, offset + 48);
                WriteUInt64(h7, output, offset + 56);
            }

            // Resets after output, so the next message starts fresh.
            Reset();
        }
    }
}
