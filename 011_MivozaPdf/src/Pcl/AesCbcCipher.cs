using System;

namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// AES in CBC mode with PKCS#7 padding over AesBlockCipher' one-block cipher, taking bytes in any
    /// amounts (AesTransform). A full block is held back until more bytes come, so the final
    /// call can pad it (encrypting) or strip its padding (decrypting).
    /// </summary>
    internal class AesCbcCipher
    {
        private AesBlockCipher cipher = new AesBlockCipher();
        private byte[] pending = new byte[16];
        private int pendingCount;
        private bool encrypting;

        internal void Init(bool encrypt, byte[] iv, byte[] key)
        {
            this.encrypting = encrypt;
            this.pendingCount = 0;
            this.cipher.Init(encrypt, iv, key);
        }

        /// <summary>
        /// Bytes that ProcessBytes gives out for count more input bytes.
        /// </summary>
        internal int GetUpdateOutputSize(int count)
        {
            int total = this.pendingCount + count;
            return total > 0 ? ((total - 1) / 16) * 16 : 0;
        }

        internal int ProcessBytes(byte[] input, int offset, int count, byte[] output, int outputOffset)
        {
            int written = 0;
            for (int i = 0; i < count; i++)
            {
                if (this.pendingCount == 16)
                {
                    this.cipher.ProcessBlock(this.pending, 0, output, outputOffset + written);
                    written += 16;
                    this.pendingCount = 0;
                }
                this.pending[this.pendingCount++] = input[offset + i];
            }
            return written;
        }

        /// <summary>
        /// Room DoFinal needs after count more input bytes.
        /// </summary>
        internal int GetOutputSize(int count)
        {
            int total = this.pendingCount + count;
            return this.encrypting ? (total / 16 + 1) * 16 : ((total + 15) / 16) * 16;
        }

        /// <summary>
        /// Writes the last block(s) and returns how many bytes were written.
        /// </summary>
        internal int DoFinal(byte[] output, int outputOffset)
        {
            int written = 0;
            if (this.encrypting)
            {
                if (this.pendingCount == 16)
                {
                    this.cipher.ProcessBlock(this.pending, 0, output, outputOffset);
                    written = 16;
                    this.pendingCount = 0;
                }
                byte padding = (byte)(16 - this.pendingCount);
                for (int i = this.pendingCount; i < 16; i++)
                {
                    this.pending[i] = padding;
                }
                this.cipher.ProcessBlock(this.pending, 0, output, outputOffset + written);
                written += 16;
            }
            else if (this.pendingCount == 16)
            {
                this.cipher.ProcessBlock(this.pending, 0, output, outputOffset);
                int padding = output[outputOffset + 15];
                if (padding < 1 || padding > 16)
                {
                    throw new InvalidOperationException("Invalid padding.");
                }
                written = 16 - padding;
            }
            this.pendingCount = 0;
            return written;
        }
    }
}
