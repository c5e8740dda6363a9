using System;
using System.IO;

namespace Mivoza.Pdf.Pcl
{
    internal class AesTransform
    {
        private AesCbcCipher cipher;

        /// <summary>
        /// The options must be applied to cipher before any Transform call.
        /// </summary>
        public AesTransform(bool encryptImpl, byte[] encryptionKey, byte[] iv)
        {
            cipher = new AesCbcCipher();
            cipher.Init(encryptImpl, iv, encryptionKey);
            if (encryptImpl)
            {
                // When encryptImpl is true, the IV is passed through Transform once at creation.
                // Its output is not kept.
                Transform(iv, 0, iv.Length);
            }
        }

        internal byte[] Transform(byte[] text)
        {
            return this.Transform(text, 0, text.Length);
        }

        internal byte[] Transform(byte[] text, int offset, int count)
        {
            // The output size comes from cipher for count input bytes. It may be zero, in which case
            // no buffer is allocated and null is returned.
            int encryptedBufferSize = cipher.GetUpdateOutputSize(count);

            byte[] encryptedBuffer = null;

            if (encryptedBufferSize > 0)
            {
                encryptedBuffer = new byte[encryptedBufferSize];
            }
            else
            {
                encryptedBufferSize = 0;
            }

            cipher.ProcessBytes(text, offset, count, encryptedBuffer, 0);

            return encryptedBuffer;
        }

        /// <summary>
        /// Finishes ecnryption process.
        /// No methods of class can be used anymore.
        /// </summary>
        internal byte[] TransformFinalBlock()
        {
            // The final size is queried with zero pending input bytes. After this call, the
            // summary says no other method may be used.
            int encryptedBufferSize = cipher.GetOutputSize(0);
            byte[] encryptedBuffer = new byte[encryptedBufferSize];

            int bytesWritten = 0;

            bytesWritten = cipher.DoFinal(encryptedBuffer, 0);

            // The result is trimmed when fewer bytes were written than allocated, so the caller
            // gets exactly bytesWritten bytes.
            if (bytesWritten != encryptedBuffer.Length)
            {
                byte[] finalBlock = new byte[bytesWritten];

                Array.Copy(encryptedBuffer, 0, finalBlock, 0, bytesWritten);

                return finalBlock;
            }
            else
            {
                return encryptedBuffer;
            }
        }

        /// <summary>
        /// Transform and TransformFinalBlock run in this order, so the final block's bytes follow
        /// the main output.
        /// </summary>
        internal byte[] TransformAll(byte[] text)
        {
            using (MemoryStream transformedSteam = new MemoryStream())
            {
                byte[] transformedBuffer = Transform(text, 0, text.Length);

                if (transformedBuffer != null && transformedBuffer.Length > 0)
                {
                    transformedSteam.Write(transformedBuffer, 0, transformedBuffer.Length);
                }

                // Any failure in the final block is swallowed, and the result then holds only the
                // bytes from Transform.
                try
                {
                    byte[] finalBlock = TransformFinalBlock();
                    transformedSteam.Write(finalBlock, 0, finalBlock.Length);
                }
                catch
                {
                    //do nothing
                }
                return transformedSteam.ToArray();
            }
        }
    }
}
