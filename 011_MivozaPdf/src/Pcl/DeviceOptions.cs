/*
 * Converts a stream into a byte array in several steps. It skips a three-byte header and reads one
 * flag byte. Then, as the flag's inverted bits dictate, it DES-decrypts the rest, inflates it with
 * Deflate, or does both in that order. Both steps write into static MemoryStreams that every call
 * shares and that are reset before each use, which is why ListAspect holds a static lock around
 * FormatCondition. OrderContext goes through ListAspect and, if that throws
 * HostProtectionException, calls FormatCondition directly.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Reflection;
using System.Globalization;
using System.Security;
using System.IO.Compression;


namespace Mivoza.Pdf.Pcl
{
    internal class DeviceOptions
    {
        private static readonly object lockObject;

        private static readonly int childWindow;

        private static readonly int optionsMap;

        /// <summary>
        /// Shared buffers for decrypted and inflated bytes; their contents are overwritten by the
        /// next call that uses them.
        /// </summary>
        private static readonly MemoryStream fontInitialized = null;

        private static readonly MemoryStream currentHandler = null;

        static DeviceOptions()
        {
            childWindow = Int32.MaxValue;

            optionsMap = Int32.MinValue;

            fontInitialized = new MemoryStream(0);

            currentHandler = new MemoryStream(0);

            lockObject = new object();
        }

        internal static byte[] ListAspect(Stream input)
        {
            byte[] result;

            lock (lockObject)
            {
                result = DeviceOptions.FormatCondition(97L, input);
            }

            return result;
        }

        /// <summary>
        /// Returns the 16 hex digits after "PublicKeyToken=" in the assembly's full name as 8 bytes
        /// in written order on a little-endian machine: Int64.Parse reads them as one number,
        /// BitConverter gives its bytes lowest first, and Array.Reverse restores digit order.
        /// Returns null when there is no token, when the token starts with n, or when parsing
        /// throws.
        /// </summary>
        private static byte[] CleanWindow(Assembly assembly)
        {
            try 
            {
                string s = assembly.FullName;

                int z = s.IndexOf("PublicKeyToken=");

                if (z < 0)
                {
                    z = s.IndexOf("publickeytoken=");
                }

                if (z < 0)
                {
                    return null;
                }

                z = z + 15;

                char n = s[z];

                if (n == 'n' || n == 'N')
                {
                    return null;
                }

                string ss = s.Substring(z, 16);

                long l = Int64.Parse(ss, NumberStyles.HexNumber);

                byte[] bytes = BitConverter.GetBytes(l);

                Array.Reverse(bytes);

                return bytes;
    
            }
            catch 
            {
            }
                
            return null;
        }

        internal static byte[] OrderContext(long isPage, Stream propIndex)
        {
            try
            {
                byte[] result = DeviceOptions.ListAspect(propIndex);

                return result;
            }
            catch (HostProtectionException)
            {
                byte[] result = DeviceOptions.FormatCondition(isPage, propIndex);

                return result;
            }
        }

        internal static byte[] FormatCondition(long isPage, Stream input)
        {
            // The loop runs for offset 1, 2 and 3, discarding three bytes so that the fourth is
            // the flag byte.
            int offset = 1;

            while (offset < 4)
            {
                //skip header bytes
                input.ReadByte();
                offset++;
            }

            ushort mask = (ushort)input.ReadByte();

            // Bits are tested after inversion, so a cleared bit 1 in the stored byte selects
            // decryption and a cleared bit 3 selects inflation; e.g. a stored 0xF5 inverts to low
            // byte 0x0A and runs both. At end of stream ReadByte gives -1, which inverts to 0 and
            // runs neither.
            mask = (ushort)~mask;

            MemoryStream ds = null;

            if ((mask & 2) != 0)
            {
                DESCryptoServiceProvider des = new DESCryptoServiceProvider();

                byte[] iv = new byte[8];

                // An 8-byte IV and then an 8-byte key follow the flag byte, so the ciphertext
                // begins at offset 20.
                input.Read(iv, 0, 8);

                des.IV = iv;

                byte[] key =
                    new byte[8];

                input.Read(key, 0, 8);

                bool emptyKey = true;

                foreach (byte d in key)
                {
                    //don't want to use linq, not supported by sl 4
                    if (d != 0)
                    {
                        emptyKey = false;
                        break;
                    }
                }

                // When the stored key bytes are all zero, the key comes from CleanWindow for the
                // executing assembly instead.
                if (emptyKey == true)
                {
                    key = DeviceOptions.CleanWindow(Assembly.GetExecutingAssembly());
                }

                des.Key = key;

                if (fontInitialized == null)
                {
                    if (DeviceOptions.childWindow == Int32.MaxValue)
                    {
                        fontInitialized.Capacity = (int)input.Length;
                    }
                    else
                    {
                        fontInitialized.Capacity = DeviceOptions.childWindow;
                    }
                }

                fontInitialized.SetLength(0);

                fontInitialized.Position = 0;

                ICryptoTransform decryptor = des.CreateDecryptor();

                int inputBlockSize = decryptor.InputBlockSize;

                byte[] outputBlock = new byte[decryptor.OutputBlockSize];

                byte[] inputBlock = new byte[decryptor.InputBlockSize];

                int position = (int)input.Position;

                // Whole blocks are decrypted while more than one block remains, leaving at most 8
                // bytes for TransformFinalBlock, which removes padding; e.g. a 44-byte input
                // decrypts blocks at 20 and 28 in the loop and the 8 bytes from 36 in the final
                // call.
                while (position + inputBlockSize < input.Length)
                {
                    input.Read(inputBlock, 0, inputBlockSize);

                    int count = decryptor.TransformBlock(inputBlock, 0, inputBlockSize, outputBlock, 0);

                    fontInitialized.Write(outputBlock, 0, count);

                    position += inputBlockSize;
                }

                input.Read(inputBlock, 0, (int)(input.Length - position));

                byte[] finalBlock = decryptor.TransformFinalBlock(inputBlock, 0, (int)(input.Length - position));

                fontInitialized.Write(finalBlock, 0, finalBlock.Length);

                //set position to 0;
                input = fontInitialized;

                // The input is swapped for the rewound plaintext, so the inflate step or the final
                // copy reads decrypted bytes.
                input.Position = 0;

                ds = fontInitialized;
            }

            if ((mask & 8) != 0)
            {
                if (currentHandler == null)
                {
                    if (DeviceOptions.optionsMap == Int32.MinValue)
                    {
                        currentHandler.Capacity = (int)input.Length * 2;
                    }
                    else
                    {
                        currentHandler.Capacity = DeviceOptions.optionsMap;
                    }
                }

                currentHandler.SetLength(0);

                currentHandler.Position = 0;//clear stream after the last use

                // Inflates from input, which is the decrypted buffer if bit 1 was selected and
                // otherwise the original stream just past the flag byte.
                DeflateStream deflate = new DeflateStream(input, CompressionMode.Decompress);

                int bufferSize = 1000;

                byte[] buffer = new byte[bufferSize];

                int read;

                // Reading stops after the first call that returns fewer than 1000 bytes, e.g.
                // reads of 1000, 1000 and 500 end the loop after the third.
                do
                {
                    read = deflate.Read(buffer, 0, bufferSize);

                    if (read > 0)
                    {
                        currentHandler.Write(buffer, 0, read);
                    }
                } while (read >= bufferSize);

                ds = currentHandler;
            }

            // ds is the inflated buffer when bit 3 ran, else the decrypted one; ToArray copies it,
            // so the returned array outlives the next reset.
            if (ds != null)
            {
                return ds.ToArray();
            }

            // Neither step ran, so the bytes from the current position to the end are returned as
            // is.
            byte[] remaining = new byte[input.Length - input.Position];

            input.Read(remaining, 0, remaining.Length);

            return remaining;
        }

        /// <summary>
        /// Returns the part of the assembly's full name before the first comma, or the whole name
        /// when there is no comma.
        /// </summary>
        private static string ExitDrive(Assembly assembly)
        {
            string s = assembly.FullName;

            int z = s.IndexOf(',');

            if (z >= 0)
            {
                s = s.Substring(0, z);
            }

            return s;
        }
    }
}
