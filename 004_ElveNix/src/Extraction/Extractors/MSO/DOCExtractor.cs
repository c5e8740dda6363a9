/*
 * Extracts plain text from a compound-file .doc document by following its piece table.
 * ExtractPlainText reads the WordDocument stream and parses the file information block at its
 * start. That block gives the encryption flag, which of two table streams to open, the character
 * counts, and where the Clx lies inside the table stream. GetClx cuts the Clx bytes out of that
 * table stream, and Clx turns them into character ranges, each with a byte offset and a one- or
 * two-byte width. ExtractTextFromCharacaterPositions then seeks to each range in the WordDocument
 * stream and decodes it, routing single-byte values 0x82–0x9F through SpecialCharacterConvertor.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Text;
using OpenMcdf;
using ElveNix.IO;

namespace ElveNix.Extraction.Extractors.MSO
{
    // https://msdn.microsoft.com/en-us/library/office/gg615597.aspx
    // http://download.microsoft.com/download/0/B/E/0BE8BDD7-E5E8-422A-ABFD-4342ED7AD886/WordDocBinaryFileFormat(WordAutomationMode)_Protocol_Specification.pdf
    // http://download.microsoft.com/download/0/B/E/0BE8BDD7-E5E8-422A-ABFD-4342ED7AD886/WordDocBinaryFileFormat(WordGeekMode)_Protocol_Specification.pdf
    public class DOCExtractor : MSOExtractor
    {
        /// <summary>
        /// Hands syncData to the base; ExtractPlainText later reads its HasAttachmentScanning flag
        /// to decide whether text is extracted at all.
        /// </summary>
        public DOCExtractor(SyncData syncData) : base(syncData)
        {
        }

        /// <summary>
        /// Holds the three parsed parts of the block that GetFileInformationBlock reads in sequence
        /// from byte 0 of the WordDocument stream.
        /// </summary>
        private class FileInformationBlock
        {
            public FileInformationBlockBase FileInformationBlockBase { get; set; }
            public FileInformationBlockRgLw97 FileInformationBlockRgLw97 { get; set; }
            public FileInformationBlockRgFcLcb97 FileInformationBlockRgFcLcb97 { get; set; }
        }

        /// <summary>
        /// Parses the first 32 bytes of the block, but only the first 12 are decoded and the rest
        /// is ignored.
        /// </summary>
        private class FileInformationBlockBase
        {
            public const int BYTE_SIZE = 32;

            public ushort FileFormatVersionNumber { get; set; }

            public ushort LanguageCode { get; set; }

            public ushort AutoTextOffset { get; set; }

            public bool IsTemplate { get; set; }

            public bool IsEncrypted { get; set; }

            /// <summary>
            /// Taken from bit 1 of the second flag byte, so it can only be 0 or 1, which
            /// TableStreamName turns into "0Table" or "1Table".
            /// </summary>
            private int TableStreamIndex { get; set; }

            public FileInformationBlockBase(byte[] bytes)
            {
                using (MemoryStream memoryStream = StreamManagerSingleton.Instance.GetStream("FileInformationBlockBase", bytes, 0, bytes.Length))
                using (BinaryReader reader = new BinaryReader(memoryStream))
                {
                    // The first two bytes are skipped unchecked, so any value there is accepted.
                    reader.ReadBytes(2);
                    FileFormatVersionNumber = reader.ReadUInt16();
                    reader.ReadBytes(2);
                    LanguageCode = reader.ReadUInt16();
                    AutoTextOffset = reader.ReadUInt16();

                    byte flagsByte1 = reader.ReadByte();
                    // BitArray numbers bits from the least significant end, so index 0 is the low
                    // bit of the byte.
                    BitArray bitArray1 = new BitArray(new[] { flagsByte1 });
                    IsTemplate = Convert.ToInt32(bitArray1[0]) == 1;

                    byte flagsByte2 = reader.ReadByte();
                    BitArray bitArray2 = new BitArray(new[] { flagsByte2 });
                    // The second flag byte carries the encryption flag in its low bit and the
                    // table-stream choice in the next bit; ExtractPlainText returns on IsEncrypted
                    // before GetClx uses the table name.
                    IsEncrypted = Convert.ToInt32(bitArray2[0]) == 1;
                    TableStreamIndex = Convert.ToInt32(bitArray2[1]);
                }
            }

            public string TableStreamName => $"{TableStreamIndex}Table";
        }

        /// <summary>
        /// Reads 44 of the 88 bytes, keeping the character counts for the main text and the other
        /// document parts that LastCP adds up.
        /// </summary>
        private class FileInformationBlockRgLw97
        {
            public const int BYTE_SIZE = 88;

            private uint ccpText { get; set; }

            private uint ccpFtn { get; set; }

            private uint ccpHdd { get; set; }

            private uint ccpAtn { get; set; }

            private uint ccpEdn { get; set; }

            private uint ccpTxbx { get; set; }

            private uint ccpHdrTxbx { get; set; }

            public FileInformationBlockRgLw97(byte[] bytes)
            {
                using (MemoryStream memoryStream = StreamManagerSingleton.Instance.GetStream("DOCExtractor", bytes, 0, bytes.Length))
                using (BinaryReader reader = new BinaryReader(memoryStream))
                {
                    reader.ReadBytes(12);
                    ccpText = reader.ReadUInt32();
                    ccpFtn = reader.ReadUInt32();
                    ccpHdd = reader.ReadUInt32();
                    // The 32-bit value between the header count and the annotation count is not
                    // needed.
                    reader.ReadBytes(4);
                    ccpAtn = reader.ReadUInt32();
                    ccpEdn = reader.ReadUInt32();
                    ccpTxbx = reader.ReadUInt32();
                    ccpHdrTxbx = reader.ReadUInt32();
                }
            }

            /// <summary>
            /// Gives the value that Clx waits for as the last CP boundary. With no other document
            /// parts it is ccpText; otherwise it is the total of all counts plus one, so ccpText
            /// 100 and ccpFtn 20 with the rest zero give 121. Convert.ToInt32 throws
            /// OverflowException if ccpText exceeds int.MaxValue.
            /// </summary>
            public int LastCP
            {
                get
                {
                    int result = Convert.ToInt32(ccpText);

                    uint alldocparts = ccpFtn + ccpHdd + ccpAtn + ccpEdn + ccpTxbx + ccpHdrTxbx;

                    // A zero total, or a total above int.MaxValue, leaves the result at ccpText
                    // alone.
                    if (alldocparts <= int.MaxValue && alldocparts > 0)
                    {
                        result = (int)(alldocparts + Convert.ToInt32(ccpText) + 1);
                    }

                    return result;
                }
            }
        }

        /// <summary>
        /// Keeps only fcClx and lcbClx, the offset and byte length of the Clx within the table
        /// stream, from the variable-size block that GetFileInformationBlock sizes.
        /// </summary>
        private class FileInformationBlockRgFcLcb97
        {
            public uint fcClx;
            public uint lcbClx;

            public FileInformationBlockRgFcLcb97(byte[] bytes)
            {
                using (MemoryStream memoryStream = StreamManagerSingleton.Instance.GetStream("FileInformationBlockRgFcLcb97", bytes, 0, bytes.Length))
                using (BinaryReader reader = new BinaryReader(memoryStream))
                {
                    // The pair sits 264 bytes into the block; a block shorter than 272 bytes makes
                    // the following ReadUInt32 calls throw EndOfStreamException.
                    reader.ReadBytes(264);
                    fcClx = reader.ReadUInt32();
                    lcbClx = reader.ReadUInt32();
                }
            }
        }

        /// <summary>
        /// Turns the raw Clx bytes into CharacterPositions, one entry per text piece, in
        /// piece-table order.
        /// </summary>
        private class Clx
        {
            public List<CharacterPosition> CharacterPositions { get; set; }

            public Clx(byte[] bytes, int lastCharacterPosition)
            {
                CharacterPositions = new List<CharacterPosition>();

                using (MemoryStream memoryStream = StreamManagerSingleton.Instance.GetStream("Clx", bytes, 0, bytes.Length))
                using (BinaryReader reader = new BinaryReader(memoryStream))
                {
                    // Skip Header
                    byte clxt;
                    // Records tagged 1 carry a 16-bit length followed by that many bytes and are
                    // skipped; the loop ends on the byte 2 that introduces the piece table, and
                    // any other byte is just consumed.
                    do
                    {
                        clxt = reader.ReadByte();
                        if (clxt == 1)
                        {
                            // Prc: skip cbGrpprl bytes of GrpPrl
                            reader.ReadBytes(reader.ReadInt16());
                        }
                    } while (clxt != 2);

                    // Read Pcdt
                    Pcdt pcdt = new Pcdt();

                    if (pcdt != null)
                    {
                        // Byte length of the piece table that follows, used below to count its
                        // descriptors.
                        uint lcb = reader.ReadUInt32();

                        // Read PlcPcd

                        PlcPcd plcPcd = new PlcPcd();

                        uint ulCP;
                        // Reads CP boundaries until one equals lastCharacterPosition, so the list
                        // ends at the boundary LastCP predicts; if none matches, reading runs on
                        // until ReadUInt32 throws EndOfStreamException.
                        do
                        {
                            ulCP = reader.ReadUInt32();
                            plcPcd.aCPArray.Add(ulCP);
                        } while (ulCP != lastCharacterPosition);

                        // A table of n pieces takes (n + 1) * 4 bytes of boundaries plus n * 8
                        // bytes of descriptors, 12n + 4 in all, so n = (lcb - 4) / 12; lcb 28
                        // gives 2.
                        int iCpCount = (int)(lcb - 4) / 12;
                        // The loop also stops once fewer than 6 bytes remain in the Clx bytes.
                        for (int i = 0; i < iCpCount && reader.BaseStream.Length - reader.BaseStream.Position >= 6; i++)
                        {
                            // We don't care about the first two bytes
                            reader.ReadBytes(2);

                            byte[] fcOffsetBytes = reader.ReadBytes(4);
                            // fc takes only the low three bytes, so bits 24–31, including the flag
                            // at bit 30 read from the BitArray, never enter the offset; bytes 00
                            // 10 00 40 give fc 0x1000 and fCompressed 1.
                            BitArray fcOffsetBitArray = new BitArray(fcOffsetBytes);

                            // We don't care about the last two bytes (Prm)
                            reader.ReadBytes(2);

                            // A reference that specifies the offset of the associated text piece.
                            FcCompressed fcCompressed = new FcCompressed
                            {
                                // 30 Bit FC Value            
                                fc = BitConverter.ToUInt32(new[] { fcOffsetBytes[0], fcOffsetBytes[1], fcOffsetBytes[2], (byte)0 }, 0),

                                // FCompressed        
                                fCompressed = Convert.ToInt32(fcOffsetBitArray[30])
                            };

                            Pcds pcds = new Pcds { fcCompressed = fcCompressed };

                            plcPcd.pcdsArray.Add(pcds);
                        }

                        // Descriptors pair with boundaries by index: descriptor i covers
                        // aCPArray[i] up to aCPArray[i + 1], and the loop below stops at whichever
                        // list runs out first.
                        pcdt.PlcPcd = plcPcd;

                        // Read CharacterPositions
                        for (int i = 0; i < pcdt.PlcPcd.pcdsArray.Count && i + 1 < pcdt.PlcPcd.aCPArray.Count; i++)
                        {
                            // The first character that this Pcd includes. This character is not included in the text piece. To locate the character in the stream of text, use the associated aCP value instead.
                            uint start = pcdt.PlcPcd.aCPArray[i];

                            // The first character that is not included within the Pcd. The range of character positions [Start, End-1) is represented by this Pcd. To locate the last character in the stream of text, use the associated aCP value instead.
                            uint end = pcdt.PlcPcd.aCPArray[i + 1];

                            Pcds entry = pcdt.PlcPcd.pcdsArray[i];

                            // 0 = Unicode encoded (2 bytes), 1 = Ascii encoded (1 byte)
                            bool unicode16 = (entry.fcCompressed.fCompressed == 0);

                            // A compressed piece stores twice its byte offset, so halving recovers
                            // it: fc 0x1000 with fCompressed 1 gives offset 0x800, while a
                            // two-byte piece uses fc unchanged.
                            uint offset = (unicode16 == true) ? (entry.fcCompressed.fc) : (entry.fcCompressed.fc / 2);

                            // End is stored inclusive as the next boundary minus one, so
                            // boundaries 0 and 10 give Start 0, End 9, a ten-character piece.
                            CharacterPositions.Add(new CharacterPosition { Unicode16 = unicode16, Start = (int)start, End = (int)end - 1, Offset = (int)offset });
                        }
                    }
                }
            }
        }

        // Character Position Structures (CPs)
        // Character Position Structures (CPs) specify the boundaries of pieces of text
        //  sharing the same formatting set and referenced by the text piece table.

        private class CharacterPosition
        {
            /// <summary>
            /// True for two bytes per character, false for one.
            /// </summary>
            public bool Unicode16;
            public int Start;
            /// <summary>
            /// Inclusive last character position of the piece.
            /// </summary>
            public int End;
            /// <summary>
            /// Byte position of the piece's first character within the WordDocument stream.
            /// </summary>
            public int Offset;
        }

        private class Pcdt
        {
            public PlcPcd PlcPcd { get; set; }
        }

        private class PlcPcd
        {
            /// <summary>
            /// Boundaries in file order; entries i and i + 1 bound piece i.
            /// </summary>
            public List<uint> aCPArray { get; set; }
            public List<Pcds> pcdsArray { get; set; }

            public PlcPcd()
            {
                aCPArray = new List<uint>();
                pcdsArray = new List<Pcds>();
            }
        }

        private class Pcds
        {
            /// <summary>
            /// One descriptor as Clx reads it: 2 skipped bytes, 4 offset bytes, 2 skipped bytes.
            /// </summary>
            public const int BYTE_SIZE = 8;

            public FcCompressed fcCompressed { get; set; }
        }

        private class FcCompressed
        {
            public uint fc { get; set; }

            /// <summary>
            /// 1 when the piece is stored one byte per character, 0 for two-byte text.
            /// </summary>
            public int fCompressed { get; set; }
        }

        public override void SetIdentifiedType(IScannedDataBuilder responseBuilder)
        {
            // Sets the Doc type unconditionally; no content is inspected here.
            responseBuilder.SetIdentifiedType(FileNameExtension.Doc);
        }

        public override void ExtractPlainText(IScannedDataBuilder responseBuilder)
        {
            // Loads the whole WordDocument stream from compoundRoot, inherited from the base, into
            // memory.
            byte[] data = compoundRoot.GetStream("WordDocument").GetData();

            // The copy is rewound so the block is parsed from byte 0; text pieces later seek by
            // absolute offset, so where the reader stops after the block does not matter.
            using (MemoryStream memoryStream = StreamManagerSingleton.Instance.GetStream("DOCExtractor"))
            {
                memoryStream.Write(data, 0, data.Length);

                // Reset position
                memoryStream.Position = 0;

                using (BinaryReader binaryReader = new BinaryReader(memoryStream))
                {
                    FileInformationBlock fileInformationBlock = GetFileInformationBlock(binaryReader);
                    // An encrypted document is marked and the method returns with no plain text
                    // set.
                    if (fileInformationBlock.FileInformationBlockBase.IsEncrypted == true)
                    {
                        responseBuilder.MarkAsEncrypted();
                        return;
                    }

                    // Without attachment scanning this method sets nothing beyond the encryption
                    // mark.
                    if (syncData.HasAttachmentScanning == true)
                    {
                        Clx clx = GetClx(compoundRoot, fileInformationBlock);
                        // GetClx returns null when the Clx would reach past the table stream, and
                        // then no plain text is set.
                        if (clx != null)
                        {
                            string plainText = ExtractTextFromCharacaterPositions(clx, binaryReader);
                            responseBuilder.SetPlainText(plainText);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Reads the parts in stream order, each starting where the previous read ended, and leaves
        /// the reader just after the variable-size block.
        /// </summary>
        private FileInformationBlock GetFileInformationBlock(BinaryReader reader)
        {
            FileInformationBlock fileInformationBlock = new FileInformationBlock();

            int iFibByteSize = FileInformationBlockBase.BYTE_SIZE;
            fileInformationBlock.FileInformationBlockBase = new FileInformationBlockBase(reader.ReadBytes(iFibByteSize));

            // Skips the 32 bytes that lie between the base part and the 88-byte count block.
            int iCswNewFibByteSize = 32;
            reader.ReadBytes(iCswNewFibByteSize);

            int iFibRgLw97ByteSize = FileInformationBlockRgLw97.BYTE_SIZE;
            fileInformationBlock.FileInformationBlockRgLw97 = new FileInformationBlockRgLw97(reader.ReadBytes(iFibRgLw97ByteSize));

            // The 16-bit value counts 8-byte entries, so 93 gives 744 bytes; ReadBytes returns
            // fewer if the stream is shorter.
            int iFibRgFcLcbSize = reader.ReadUInt16() * 8;
            // Common values for iFibRgFcLcbSize are: 744, 1464, 1648, 1728, 1792 and 1824

            fileInformationBlock.FileInformationBlockRgFcLcb97 = new FileInformationBlockRgFcLcb97(reader.ReadBytes(iFibRgFcLcbSize));
            // NOTE: We're only reading the information we need here, there is other information after this

            return fileInformationBlock;
        }

        private Clx GetClx(CFStorage compoundRoot, FileInformationBlock fib)
        {
            byte[] tableBytes = compoundRoot.GetStream(fib.FileInformationBlockBase.TableStreamName).GetData();
            // The long cast keeps the sum of two uints from wrapping; once both fit within the
            // array length, the Convert.ToInt32 calls below cannot overflow.
            if ((long)fib.FileInformationBlockRgFcLcb97.fcClx + fib.FileInformationBlockRgFcLcb97.lcbClx > tableBytes.Length)
            {
                return null;
            }

            using (MemoryStream memoryStream = StreamManagerSingleton.Instance.GetStream("DOCExtractor.Table"))
            {
                memoryStream.Write(tableBytes, 0, tableBytes.Length);

                // Reset position
                memoryStream.Position = 0;

                using (BinaryReader tableStreamReader = new BinaryReader(memoryStream))
                {
                    int iOffset = Convert.ToInt32(fib.FileInformationBlockRgFcLcb97.fcClx);

                    // Skips to fcClx, then takes the next lcbClx bytes as the Clx.
                    tableStreamReader.ReadBytes(iOffset);

                    int iCount = Convert.ToInt32(fib.FileInformationBlockRgFcLcb97.lcbClx);

                    byte[] clxBytes = tableStreamReader.ReadBytes(iCount);
                    // LastCP tells Clx which boundary value ends its list of CPs.
                    int lastCP = fib.FileInformationBlockRgLw97.LastCP;
                    Clx clx = new Clx(clxBytes, lastCP);

                    return clx;
                }
            }
        }

        /// <summary>
        /// Decodes the pieces in list order and joins them with no separators between pieces.
        /// </summary>
        private string ExtractTextFromCharacaterPositions(Clx clx, BinaryReader binaryReader)
        {
            StringBuilder stringBuilder8 = new StringBuilder();

            foreach (CharacterPosition characterPosition in clx.CharacterPositions)
            {
                // Guards the cast of the position to int; a position past int.MaxValue skips the
                // piece.
                if (binaryReader.BaseStream.Position <= int.MaxValue)
                {
                    int streamPosition = (int)binaryReader.BaseStream.Position;
                    // Adding this relative offset back to the position lands on
                    // characterPosition.Offset, clamped to the stream length: position 1000 and
                    // Offset 2048 give offset 1048 and a seek to 2048.
                    int offset = characterPosition.Offset - streamPosition;

                    binaryReader.BaseStream.Position = Math.Min((long)streamPosition + offset, binaryReader.BaseStream.Length);
                        
                    long remaining = binaryReader.BaseStream.Length - binaryReader.BaseStream.Position;
                    // Bytes needed are the inclusive character count times the width, so Start 0,
                    // End 9 in a two-byte piece needs 20; count is then cut to the bytes left, so
                    // a piece past the end reads nothing.
                    long length = ((long)characterPosition.End - characterPosition.Start + 1) * (characterPosition.Unicode16 ? 2 : 1);
                    int count = (int)Math.Max(0L, Math.Min(length, remaining));

                    byte[] rawText = binaryReader.ReadBytes(count);

                    if (characterPosition.Unicode16)
                    {
                        // Convert back to unicode16
                        stringBuilder8.Append(Encoding.Unicode.GetString(rawText));
                    }
                    else
                    {
                        // Convert back to ascii
                        foreach (byte b in rawText)
                        {
                            // Bytes 0x82 to 0x9F go through SpecialCharacterConvertor; every other
                            // byte becomes the char with the same code, so 0x41 gives 'A' and 0xE9
                            // gives 'é'.
                            if (b >= 0x82 && b < 0xA0)
                            {
                                stringBuilder8.Append(SpecialCharacterConvertor(b));
                            }
                            else
                            {
                                stringBuilder8.Append((char)b);
                            }
                        }
                    }
                }
            }

            return stringBuilder8.ToString();
        }

        /// <summary>
        /// Maps a byte from 0x82 to 0x9F to the single character listed for it; a byte with no case
        /// returns the empty string and so drops out of the text.
        /// </summary>
        private string SpecialCharacterConvertor(byte c)
        {
            string result = string.Empty;

            // https://msdn.microsoft.com/en-us/library/office/gg615597.aspx
            switch (c)
            {
                case 0x82:
                    result = '‚'.ToString();
                    break;
                case 0x83:
                    result = 'ƒ'.ToString();
                    break;
                case 0x84:
                    result = '„'.ToString();
                    break;
                case 0x85:
                    result = '…'.ToString();
                    break;
                case 0x86:
                    result = '†'.ToString();
                    break;
                case 0x87:
                    result = '‡'.ToString();
                    break;
                case 0x88:
                    result = 'ˆ'.ToString();
                    break;
                case 0x89:
                    result = '‰'.ToString();
                    break;
                case 0x8A:
                    result = 'Š'.ToString();
                    break;
                case 0x8B:
                    result = '‹'.ToString();
                    break;
                case 0x8C:
                    result = 'Œ'.ToString();
                    break;

                // 0x8D to 0x90 have no case and fall through to the empty result.
                case 0x91:
                    result = '‘'.ToString();
                    break;
                case 0x92:
                    result = '’'.ToString();
                    break;
                case 0x93:
                    result = '“'.ToString();
                    break;
                case 0x94:
                    result = '”'.ToString();
                    break;
                case 0x95:
                    result = '•'.ToString();
                    break;
                case 0x96:
                    result = '–'.ToString();
                    break;
                case 0x97:
                    result = '—'.ToString();
                    break;
                case 0x98:
                    result = '˜'.ToString();
                    break;
                case 0x99:
                    result = '™'.ToString();
                    break;
                case 0x9A:
                    result = 'š'.ToString();
                    break;
                case 0x9B:
                    result = '›'.ToString();
                    break;
                case 0x9C:
                    result = 'œ'.ToString();
                    break;

                // 0x9D and 0x9E likewise have no case and yield an empty string.
                case 0x9F:
                    result = 'Ÿ'.ToString();
                    break;
            }

            return result;
        }
    }
}
