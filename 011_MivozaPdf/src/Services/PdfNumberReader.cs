/*
 * Reads big-endian numbers from a stream into the caller's scratch buffer and combines the bytes
 * most significant first. ReadInt needs a buffer of at least 4 bytes. The signed, unsigned and
 * fixed-point readers build on ReadUShort and ReadInt by casting or scaling their result.
 */
using System.ComponentModel;
using System.IO;

namespace Mivoza.Pdf.Services
{
    [EditorBrowsable(EditorBrowsableState.Never)]
    public class PdfNumberReader
    {
        public static int ReadByte(System.IO.Stream stream)
        {
            return stream.ReadByte();
        }

        public static double ReadF2Dot14(System.IO.Stream stream, byte[] buffer)
        {
            ushort value = PdfNumberReader.ReadUShort(stream, buffer);
            // The top two bits hold the signed integer part; when the higher of them is set, the
            // OR fills the upper bits so the short becomes negative, e.g. 0xC000 gives 3, then
            // 0xFFFF, which is -1, plus fraction 0, so -1.0; 0x7000 gives 1 + 12288/16384 = 1.75.
            ushort integer = (ushort)(value >> 14);
            if ((integer & 2) == 2)
            {
                integer |= 65534;
            }
            short signedInteger = (short)integer;
            return (float)signedInteger + (float)(value & 16383) / 16384f;
        }

        public static uint ReadUInt(System.IO.Stream stream, byte[] buffer)
        {
            return (uint)PdfNumberReader.ReadInt(stream, buffer);
        }

        public static int ReadInt(System.IO.Stream stream, byte[] buffer)
        {
            stream.Read(buffer, 0, 4);
            // Big-endian combination: bytes 00 00 01 02 give 258.
            return (int)((int)buffer[0] << 24) + ((int)buffer[1] << 16) + ((int)buffer[2] << 8) + (int)buffer[3];
        }

        public static uint ReadUInt24(System.IO.Stream stream, byte[] buffer)
        {
            stream.Read(buffer, 0, 3);
            return ((uint)buffer[0] << 16) + ((uint)buffer[1] << 8) + (uint)buffer[2];
        }

        public static double ReadFixed(System.IO.Stream stream, byte[] buffer)
        {
            // 16.16 fixed point: 0x00018000 is 98304, and 98304 / 65536 = 1.5.
            return ((double)PdfNumberReader.ReadInt(stream, buffer) / 65536.0);
        }

        public static ushort ReadUShort(System.IO.Stream stream, byte[] buffer)
        {
            stream.Read(buffer, 0, 2);
            return (ushort)((buffer[0] << 8) + buffer[1]);
        }

        public static short ReadShort(System.IO.Stream stream, byte[] buffer)
        {
            // The cast reinterprets the bits, so 0xFFFE reads as -2.
            return (short)PdfNumberReader.ReadUShort(stream, buffer);
        }
    }
}
