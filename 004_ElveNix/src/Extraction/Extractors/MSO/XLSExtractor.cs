/*
 * Reports encryption in a binary Excel workbook and extracts the strings of its shared string
 * table. ExtractPlainText takes the Workbook or Book stream and requires the first record to be a
 * BOF. It then reads 4-byte record headers, skipping bodies, until a FILEPASS record marks the
 * file encrypted, the first SST record is decoded or the data runs out. ExtractTextFromSST and
 * SkipSstBytes share a count of bytes left in the current record and read the next header whenever
 * it reaches zero, so strings can continue across records. The record classes are views over
 * header-plus-body arrays built by GetBiffRecord.
 */
using System;
using System.Collections;
using System.IO;
using System.Linq;
using System.Text;

namespace ElveNix.Extraction.Extractors.MSO
{
    /// <summary>
    /// https://msdn.microsoft.com/en-us/library/office/cc313154(v=office.12).aspx
    /// </summary>
    public class XLSExtractor : MSOExtractor
    {
        /// <summary>
        /// Record ids as read from the first two bytes of each record. Only FILEPASS, SST, EOF and
        /// the four BOF ids are acted on; the rest only give names to ids.
        /// </summary>
        private enum BIFFRECORDTYPE : ushort
        {
            INTERFACEHDR = 0x00E1,
            MMS = 0x00C1,
            MERGECELLS = 0x00E5,
            INTERFACEEND = 0x00E2,
            WRITEACCESS = 0x005C,
            CODEPAGE = 0x0042,
            DSF = 0x0161,
            TABID = 0x013D,
            FNGROUPCOUNT = 0x009C,
            FILEPASS = 0x002F,
            WINDOWPROTECT = 0x0019,
            PROTECT = 0x0012,
            PASSWORD = 0x0013,
            PROT4REV = 0x01AF,
            PROT4REVPASSWORD = 0x01BC,
            WINDOW1 = 0x003D,
            // legacy
            BACKUP = 0x0040,
            HIDEOBJ = 0x008D,
            RECORD1904 = 0x0022,
            REFRESHALL = 0x01B7,
            BOOKBOOL = 0x00DA,
            FONT = 0x0031,
            FONT_V34 = 0x0231,
            FORMAT = 0x041E,
            FORMAT_V23 = 0x001E,
            XF = 0x00E0,
            XF_V4 = 0x0443,
            XF_V3 = 0x0243,
            XF_V2 = 0x0043,
            IXFE = 0x0044,
            // legacy
            STYLE = 0x0293,
            BOUNDSHEET = 0x0085,
            COUNTRY = 0x008C,
            SST = 0x00FC,
            CONTINUE = 0x003C,
            EXTSST = 0x00FF,
            BOF = 0x0809,
            BOF_V2 = 0x0009,
            BOF_V3 = 0x0209,
            BOF_V4 = 0x0409,
            EOF = 0x000A,
            // legacy
            CALCCOUNT = 0x000C,
            // legacy
            CALCMODE = 0x000D,
            // legacy
            PRECISION = 0x000E,
            // legacy
            REFMODE = 0x000F,
            // legacy
            DELTA = 0x0010,
            ITERATION = 0x0011,
            SAVERECALC = 0x005F,
            PRINTHEADERS = 0x002A,
            // legacy
            PRINTGRIDLINES = 0x002B,
            // legacy
            GUTS = 0x0080,
            // legacy
            WSBOOL = 0x0081,
            // legacy
            GRIDSET = 0x0082,
            // legacy
            DEFAULTROWHEIGHT_V2 = 0x0025,
            DEFAULTROWHEIGHT = 0x0225,
            HEADER = 0x0014,
            FOOTER = 0x0015,
            HCENTER = 0x0083,
            VCENTER = 0x0084,
            PRINTSETUP = 0x00A1,
            DFAULTCOLWIDTH = 0x0055,
            DIMENSIONS = 0x0200,
            DIMENSIONS_V2 = 0x0000,
            ROW_V2 = 0x0008,
            ROW = 0x0208,
            WINDOW2 = 0x023E,
            SELECTION = 0x001D,
            INDEX = 0x020B,
            DBCELL = 0x00D7,
            BLANK = 0x0201,
            BLANK_OLD = 0x0001,
            MULBLANK = 0x00BE,
            INTEGER = 0x0202,
            INTEGER_OLD = 0x0002,
            NUMBER = 0x0203,
            NUMBER_OLD = 0x0003,
            LABEL = 0x0204,
            LABEL_OLD = 0x0004,
            LABELSST = 0x00FD,
            FORMULA = 0x0006,
            FORMULA_V3 = 0x0206,
            FORMULA_V4 = 0x0406,
            BOOLERR = 0x0205,
            BOOLERR_OLD = 0x0005,
            ARRAY = 0x0221,
            RK = 0x027E,
            MULRK = 0x00BD,
            RSTRING = 0x00D6,
            SHAREDFMLA = 0x04BC,
            SHAREDFMLA_OLD = 0x00BC,
            STRING = 0x0207,
            STRING_OLD = 0x0007,
            CF = 0x01B1,
            CODENAME = 0x01BA,
            CONDFMT = 0x01B0,
            DCONBIN = 0x01B5,
            DV = 0x01BE,
            DVAL = 0x01B2,
            HLINK = 0x01B8,
            MSODRAWINGGROUP = 0x00EB,
            MSODRAWING = 0x00EC,
            MSODRAWINGSELECTION = 0x00ED,
            PARAMQRY = 0x00DC,
            QSI = 0x01AD,
            SUPBOOK = 0x01AE,
            SXDB = 0x00C6,
            SXDBEX = 0x0122,
            SXFDBTYPE = 0x01BB,
            SXRULE = 0x00F0,
            SXEX = 0x00F1,
            SXFILT = 0x00F2,
            SXNAME = 0x00F6,
            SXSELECT = 0x00F7,
            SXPAIR = 0x00F8,
            SXFMLA = 0x00F9,
            SXFORMAT = 0x00FB,
            SXFORMULA = 0x0103,
            SXVDEX = 0x0100,
            TXO = 0x01B6,
            USERBVIEW = 0x01A9,
            USERSVIEWBEGIN = 0x01AA,
            USERSVIEWEND = 0x01AB,
            USESELFS = 0x0160,
            XL5MODIFY = 0x0162,
            OBJ = 0x005D,
            NOTE = 0x001C,
            SXEXT = 0x00DC,
            VERTICALPAGEBREAKS = 0x001A,
            XCT = 0x0059,
            UNCALCED = 0x005E,
            QUICKTIP = 0x0800
        }

        /// <summary>
        /// Values of the 16-bit type field at body offset 2 of a BOF record, exposed through
        /// BiffBOF.Type; nothing here branches on them.
        /// </summary>
        private enum BIFFTYPE : ushort
        {
            WorkbookGlobals = 0x0005,
            VBModule = 0x0006,
            Worksheet = 0x0010,
            Chart = 0x0020,
            v4MacroSheet = 0x0040,
            v4WorkbookGlobals = 0x0100
        }

        /// <summary>
        /// The 4-byte prefix of every record: a 16-bit id at offset 0 and a 16-bit body length at
        /// offset 2, so one record body is at most 65535 bytes. The array must hold 4 bytes or
        /// BitConverter throws.
        /// </summary>
        private class BiffHeader
        {
            /// <summary>
            /// Kept so GetBiffRecord can put the header back in front of the body.
            /// </summary>
            public readonly byte[] Bytes;
            public readonly BIFFRECORDTYPE RecordType;
            public readonly int RecordSize;

            public BiffHeader(byte[] bytes)
            {
                Bytes = bytes;
                RecordType = (BIFFRECORDTYPE)BitConverter.ToUInt16(bytes, 0);
                RecordSize = BitConverter.ToUInt16(bytes, 2);
            }
        }

        /// <summary>
        /// BIFF records
        /// See https://msdn.microsoft.com/en-us/library/dd922798.aspx
        /// </summary>
        private class BiffRecord
        {
            /// <summary>
            /// All BIFF records will have a 4-byte header {2-byte RecordType + 2-byte Size}
            /// and a [Size]-byte record data block will follow the header. Thus, the +4
            /// allows the XLS Data structure access to the RecordSize and RecordData.
            /// </summary>
            private const int ContentOffset = 4;
            /// <summary>
            /// Holds header plus body. Every read is positioned relative to the offset given to the
            /// constructor, so the array may also hold data before this record.
            /// </summary>
            public readonly byte[] Bytes;
            /// <summary>
            /// Absolute index of the first body byte, which is offset + 4. Example: offset 0 → 4,
            /// so Id comes from bytes 0–1 and RecordSize from bytes 2–3.
            /// </summary>
            public readonly int RecordContentOffset;

            /// <summary>
            /// Don't use the byte[].Length as it may not accurately represent the length of the
            /// Biff Record in the continue xls sections. Also define the ContentOffset instead of
            /// using offset + 4.
            /// </summary>
            public BiffRecord(byte[] bytes, uint offset)
            {
                Bytes = bytes;
                RecordContentOffset = ContentOffset + (int)offset;
            }

            public BIFFRECORDTYPE Id => (BIFFRECORDTYPE)BitConverter.ToUInt16(Bytes, RecordContentOffset - ContentOffset);

            /// <summary>
            /// Read from the two bytes just before the body, the same length field that BiffHeader
            /// reads.
            /// </summary>
            public UInt16 RecordSize => BitConverter.ToUInt16(Bytes, RecordContentOffset - 2);

            /// <summary>
            /// Total bytes the record takes up, including its 4-byte header; a 1000-byte body gives
            /// 1004.
            /// </summary>
            public int Size => ContentOffset + RecordSize;

            internal int Offset => RecordContentOffset - ContentOffset;

            /// <summary>
            /// Every Read* offset is relative to the first body byte, so ReadUInt16(2) reads
            /// absolute bytes 6–7 for a record starting at offset 0.
            /// </summary>
            public byte ReadByte(Int32 offset) => Buffer.GetByte(Bytes, RecordContentOffset + offset);

            public UInt16 ReadUInt16(Int32 offset) => BitConverter.ToUInt16(Bytes, RecordContentOffset + offset);

            public UInt32 ReadUInt32(Int32 offset) => BitConverter.ToUInt32(Bytes, RecordContentOffset + offset);

            public UInt64 ReadUInt64(Int32 offset) => BitConverter.ToUInt64(Bytes, RecordContentOffset + offset);

            /// <summary>
            /// Return a short from the byte array at a given position
            /// </summary>
            public Int16 ReadInt16(Int32 offset) => BitConverter.ToInt16(Bytes, RecordContentOffset + offset);

            public Int32 ReadInt32(Int32 offset) => BitConverter.ToInt32(Bytes, RecordContentOffset + offset);

            public Int64 ReadInt64(Int32 offset) => BitConverter.ToInt64(Bytes, RecordContentOffset + offset);

            /// <summary>
            /// Copies size bytes from the given body offset into a new array; a range past the end
            /// of Bytes makes Buffer.BlockCopy throw ArgumentException.
            /// </summary>
            public Byte[] ReadArray(Int32 offset, Int32 size)
            {
                Byte[] data = new Byte[size];
                System.Buffer.BlockCopy(Bytes, RecordContentOffset + offset, data, 0, size);
                return data;
            }

            public Single ReadFloat(Int32 offset) => BitConverter.ToSingle(Bytes, RecordContentOffset + offset);

            public Double ReadDouble(Int32 offset) => BitConverter.ToDouble(Bytes, RecordContentOffset + offset);
        }

        /// <summary>
        /// BIFF Records Header
        /// </summary>
        private class BiffBOF : BiffRecord
        {
            internal BiffBOF(byte[] bytes, uint offset) : base(bytes, offset) { }

            /// <summary>
            /// BIFF version check
            /// </summary>
            public UInt16 Version => ReadUInt16(0);

            /// <summary>
            /// The type sits at body offset 2, right after the version word.
            /// </summary>
            public BIFFTYPE Type => (BIFFTYPE)ReadUInt16(2);

            /// <summary>
            /// Build Code that was used to create the file
            /// </summary>
            public UInt16 CreationId => RecordSize < 6 ? (UInt16)0 : ReadUInt16(4);

            /// <summary>
            /// The optional fields compare RecordSize with their end position and return 0 when the
            /// record is too short to hold them. Example: a BOF with a 4-byte body gives 0 for
            /// CreationId, CreationYear, HistoryFlag and MinVersionToOpen.
            /// </summary>
            public UInt16 CreationYear => RecordSize < 8 ? (UInt16)0 : ReadUInt16(6);

            //
            // BIFF 8
            //

            /// <summary>
            /// Flags defining history of file in single bits
            /// </summary>
            public UInt32 HistoryFlag => RecordSize < 12 ? 0 : ReadUInt32(8);

            public UInt32 MinVersionToOpen => RecordSize < 16 ? 0 : ReadUInt32(12);
        }

        /// <summary>
        /// SST, Shared String Table
        /// </summary>
        private class BiffSST : BiffRecord
        {
            internal BiffSST(byte[] bytes, uint offset) : base(bytes, offset)
            {
            }

            /// <summary>
            /// Total reference count at body offset 0; ExtractTextFromSST loops on UniqueCount, not
            /// on this value.
            /// </summary>
            public UInt32 Count => ReadUInt32(0);

            /// <summary>
            /// Number of distinct strings that follow in the SST and its continuation records; it
            /// sets how many times ExtractTextFromSST loops.
            /// </summary>
            public UInt32 UniqueCount => ReadUInt32(4);
        }

        /// <summary>
        /// Per-string header filled field by field from the stream in ExtractTextFromSST; a new
        /// instance is made for each string and discarded after it.
        /// </summary>
        private class SSTStringHeader
        {
            // Length of the string
            public UInt16 cch;
            // 0, if all the characters in the string are compressed and represent 8-bit values
            // The high-byte of each character is zero and can be discarded
            // 1, if the characters are uncompressed and represent UTF-16LE characters
            public int fHighByte;
            /// <summary>
            /// Bit 1 of the flags byte; it is read but never consulted.
            /// </summary>
            public int reserved1;
            // 0, if there is no extended string data
            // 1, if there is extended string data
            public int fExtSt;
            // 0, if there is no formatting data
            // 1, if there is formatting data
            public int fRichSt;
            // Optional, formatting information run can be empty with size = 0
            public UInt16 cRun;
            // Optional, size of the extended string data. Can be zero.
            public UInt32 cbExtRst;
        }

        public XLSExtractor(IO.SyncData syncData) : base(syncData)
        {
        }

        /// <summary>
        /// Tags the result as Xls; the content is not inspected here.
        /// </summary>
        public override void SetIdentifiedType(IScannedDataBuilder responseBuilder)
        {
            responseBuilder.SetIdentifiedType(FileNameExtension.Xls);
        }

        /// <summary>
        /// Reads the whole workbook stream and then handles records in order. Only the SST body is
        /// decoded; every other body is skipped by its declared length, so the reader stays aligned
        /// on record headers.
        /// </summary>
        public override void ExtractPlainText(IScannedDataBuilder responseBuilder)
        {
            var streamName = "Workbook";
            // Prefers the Workbook stream and falls back to Book when entries lacks it; if neither
            // is listed, GetStream is still asked for Book.
            var hasWorkbook = entries.Contains(streamName);

            if (hasWorkbook == false)
            {
                streamName = "Book";
            }

            var xlsDocumentBytes = compoundRoot.GetStream(streamName).GetData();

            using (var memoryStream = IO.StreamManagerSingleton.Instance.GetStream("XLSExtractor"))
            {
                // The whole stream is copied into memory and rewound, so BinaryReader starts at
                // the first record.
                memoryStream.Write(xlsDocumentBytes, 0, xlsDocumentBytes.Length);
                memoryStream.Position = 0;

                using (var binaryReader = new BinaryReader(memoryStream))
                {

                    // BiffHeader is first 4 bytes
                    var headerBytes = binaryReader.ReadBytes(4);
                    // The first record is read whole and wrapped. Only one of the four BOF ids
                    // yields a BiffBOF; for anything else nothing is extracted and the method
                    // simply returns.
                    var header = new BiffHeader(headerBytes);
                    var recordBytes = binaryReader.ReadBytes(header.RecordSize);

                    var biffRecord = GetBiffRecord(header, recordBytes);
                    if (biffRecord is BiffBOF)
                    {
                        // isEncrypted ends the method right after the switch; hasSstData ends the
                        // loop after the first SST, so any later SST record is ignored.
                        var isEncrypted = false;
                        var hasSstData = false;
                        do
                        {
                            headerBytes = binaryReader.ReadBytes(4);
                            // A short read means the data ended between records, which ends the
                            // loop with no text set.
                            if (headerBytes.Length < 4)
                            {
                                break;
                            }
                            header = new BiffHeader(headerBytes);
                            switch (header.RecordType)
                            {
                                case BIFFRECORDTYPE.FILEPASS:
                                    // The FILEPASS body is not read because the method returns
                                    // right after the switch.
                                    isEncrypted = true;
                                    responseBuilder.MarkAsEncrypted();
                                    break;
                                case BIFFRECORDTYPE.SST:
                                    hasSstData = true;
                                    // ExtractTextFromSST consumes the SST body and any
                                    // continuation records it needs. The text is built even when
                                    // scanning is off and is then dropped.
                                    var text = ExtractTextFromSST(header, binaryReader);
                                    if (syncData.HasAttachmentScanning)
                                    {
                                        responseBuilder.SetPlainText(text);
                                    }
                                    break;
                                case BIFFRECORDTYPE.EOF:
                                    // An EOF record has no data to read
                                    break;
                                default:
                                    // Also skips the BOF records of later substreams, so the loop
                                    // keeps going past sheet boundaries until it meets an SST or
                                    // the end of the data.
                                    binaryReader.ReadBytes(header.RecordSize);
                                    break;
                            }
                            if (isEncrypted)
                            {
                                return;
                            }
                        } while (hasSstData == false);
                    }

                }

            }
        }

        /// <summary>
        /// Reads the SST from the position just after its 4-byte header. remainingInRecord counts
        /// the unread body bytes of the current SST or continuation record, and every read
        /// subtracts from it. When it reaches zero, the next 4-byte header is read and its length
        /// becomes the new budget. That header's id is not checked, so whatever record follows is
        /// treated as a continuation.
        /// </summary>
        private string ExtractTextFromSST(BiffHeader header, BinaryReader binaryReader)
        {
            var stringBuilder = new StringBuilder();
            // The first 8 body bytes hold the total and unique counts. They are joined to the
            // header so BiffSST can read them at body offsets 0 and 4.
            var sstRecordHeaderBytes = binaryReader.ReadBytes(8);

            // The cast always succeeds because this method is only called for an SST header, which
            // GetBiffRecord maps to BiffSST.
            var sstRecord = GetBiffRecord(header, sstRecordHeaderBytes) as BiffSST;
            // Example: an SST body of 8224 bytes leaves 8216 bytes for strings before a
            // continuation header has to be read.
            var remainingInRecord = header.RecordSize - sstRecordHeaderBytes.Length;
            for (var i = 0; i < sstRecord.UniqueCount; i++)
            {
                // Checked only at the start of each string. When the budget is used up, the next
                // header is read, and unlike inside a string no flags byte is expected after it.
                if (remainingInRecord <= 0)
                {
                    remainingInRecord = new BiffHeader(binaryReader.ReadBytes(4)).RecordSize;
                }
                var stringHeader = new SSTStringHeader();

                stringHeader.cch = binaryReader.ReadUInt16();
                var sstStringFlags = binaryReader.ReadByte();
                // Three bytes consumed: 2 for cch and 1 for the flags byte.
                remainingInRecord -= 3;
                // BitArray indexes a byte from its least significant bit, so index 0 is 0x01, 2 is
                // 0x04 and 3 is 0x08. Example: flags 0x09 → fHighByte 1, fExtSt 0, fRichSt 1.
                var bitArr = new BitArray(new[] { sstStringFlags });

                stringHeader.fHighByte = Convert.ToInt32(bitArr[0]);
                stringHeader.reserved1 = Convert.ToInt32(bitArr[1]);
                stringHeader.fExtSt = Convert.ToInt32(bitArr[2]);
                stringHeader.fRichSt = Convert.ToInt32(bitArr[3]);

                // The run count and then the extended-data size come before the characters, each
                // present only when its flag is set.
                if (stringHeader.fRichSt == 1)
                {
                    stringHeader.cRun = binaryReader.ReadUInt16();
                    remainingInRecord -= 2;
                }

                if (stringHeader.fExtSt == 1)
                {
                    stringHeader.cbExtRst = binaryReader.ReadUInt32();
                    remainingInRecord -= 4;
                }

                // if fHighByte, uncompressed string of UTF-16LE
                // else, compressed string of 8-bit values
                var highByte = stringHeader.fHighByte;
                // charsLeft counts characters, not bytes. The stream-length test stops the loop if
                // the data ends before cch characters are read.
                var charsLeft = (int)stringHeader.cch;
                while (charsLeft > 0 && binaryReader.BaseStream.Position < binaryReader.BaseStream.Length)
                {
                    if (remainingInRecord <= 0)
                    {
                        // Characters continued in a CONTINUE record start with a new flags byte
                        remainingInRecord = new BiffHeader(binaryReader.ReadBytes(4)).RecordSize - 1;
                        // Only bit 0 of the new flags byte is used, so a string can switch between
                        // 1-byte and 2-byte characters at each record boundary. The RecordSize − 1
                        // above accounts for this byte.
                        highByte = binaryReader.ReadByte() & 0x01;
                    }
                    // Takes as many whole characters as fit in what is left of the record.
                    // Example: cch 10, compressed, 4 bytes left → 4 characters are read, the
                    // budget drops to 0 and 6 characters remain. The next pass reads a 20-byte
                    // continuation (budget 19) with flags 0x01, so min(6, 19 / 2 = 9) = 6
                    // characters take 12 bytes and leave a budget of 7.
                    var charCount = Math.Min(charsLeft, highByte == 0 ? remainingInRecord : remainingInRecord / 2);
                    // Reached when only one byte is left for a 2-byte character or a continuation
                    // record is empty; the rest of the string is then abandoned.
                    if (charCount <= 0)
                    {
                        break;
                    }
                    var size = highByte == 0 ? charCount : charCount * 2;
                    var sstStringBytes = binaryReader.ReadBytes(size);
                    remainingInRecord -= size;
                    charsLeft -= charCount;

                    // Uncompressed chunks are UTF-16LE. Compressed chunks map each byte straight
                    // to the code point of the same value.
                    if (highByte == 1)
                    {
                        stringBuilder.Append(Encoding.Unicode.GetString(sstStringBytes));
                    }
                    else
                    {
                        stringBuilder.Append(new string(sstStringBytes.Select(b => (char)b).ToArray()));
                    }
                }

                // Tokenize by spaces
                stringBuilder.Append(" ");

                // Formatting runs are 4 bytes each and follow the characters; they are skipped,
                // possibly across a record boundary. Example: cRun 3 → 12 bytes skipped.
                if (stringHeader.fRichSt == 1)
                {
                    SkipSstBytes(binaryReader, ref remainingInRecord, stringHeader.cRun * 4);
                }

                if (stringHeader.fExtSt == 1)
                {
                    // The cbExtRst bytes of extended data follow the runs and are skipped the same
                    // way.
                    SkipSstBytes(binaryReader, ref remainingInRecord, stringHeader.cbExtRst);
                }
            }

            // The result ends with a space whenever at least one string was processed.
            return stringBuilder.ToString();
        }

        /// <summary>
        /// Discards count bytes that may span several records. It shares the caller's
        /// remainingInRecord so the budget stays correct for the next string. At a record boundary
        /// it reads a plain 4-byte header with no flags byte, and it stops early if the stream
        /// ends. Example: count 10, budget 4 → 4 bytes skipped, the next header gives 30, 6 more
        /// bytes are skipped and the budget left is 24.
        /// </summary>
        private static void SkipSstBytes(BinaryReader binaryReader, ref int remainingInRecord, long count)
        {
            while (count > 0 && binaryReader.BaseStream.Position < binaryReader.BaseStream.Length)
            {
                if (remainingInRecord <= 0)
                {
                    remainingInRecord = new BiffHeader(binaryReader.ReadBytes(4)).RecordSize;
                }
                // The result fits in an int because it is never larger than remainingInRecord.
                var chunk = (int)Math.Min(count, remainingInRecord);
                binaryReader.ReadBytes(chunk);
                remainingInRecord -= chunk;
                count -= chunk;
            }
        }

        /// <summary>
        /// Rebuilds one contiguous header-plus-body array so the record classes can use their fixed
        /// offsets, with the body starting at index 4. Returns a BiffBOF for any of the four BOF
        /// ids, a BiffSST for SST and null for every other id.
        /// </summary>
        private BiffRecord GetBiffRecord(BiffHeader header, byte[] record)
        {
            // Set BiffBOF.Bytes as the header + record bytes combined
            var recordBytes = new byte[header.Bytes.Length + record.Length];
            Buffer.BlockCopy(header.Bytes, 0, recordBytes, 0, header.Bytes.Length);
            Buffer.BlockCopy(record, 0, recordBytes, header.Bytes.Length, record.Length);
            // Always 0 because the array holds exactly one record, starting at its first byte.
            uint recordOffset = 0;

            switch (header.RecordType)
            {
                case BIFFRECORDTYPE.BOF_V2:
                case BIFFRECORDTYPE.BOF_V3:
                case BIFFRECORDTYPE.BOF_V4:
                case BIFFRECORDTYPE.BOF:
                    return new BiffBOF(recordBytes, recordOffset);
                case BIFFRECORDTYPE.SST:
                    return new BiffSST(recordBytes, recordOffset);
                default:
                    return null;
            }
        }
    }
}
