/*
 * Detects encryption in a binary PowerPoint file and extracts its text. ExtractPlainText(builder)
 * first compares a 32-bit value from the Current User stream with the encrypted-session constant.
 * Only for an unencrypted file with attachment scanning enabled does it read the PowerPoint
 * Document stream. That stream is walked as a flat run of top-level records framed by 8-byte
 * headers, which PPRecordHeader decodes, and every body except a main master goes to
 * ParseRecordBytes. That method slides an 8-byte window across the body looking for text-bytes and
 * text-chars atom headers, decodes them as Latin-1 or UTF-16 and joins them with spaces.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace ElveNix.Extraction.Extractors.MSO
{
    /// <summary>
    /// Relies on the base class for two things: compoundRoot, which supplies the named streams, and
    /// syncData, whose scanning flag decides whether text is extracted at all.
    /// </summary>
    public class PPTExtractor : MSOExtractor
    {
        /// <summary>
        /// Record type numbers as stored in bytes 2–3 of each record header. Only MainMaster,
        /// TextCharsAtom and TextBytesAtom are acted on; the other members name values and take
        /// part in the Enum.IsDefined check in ParseRecordBytes.
        /// </summary>
        [Flags]
        private enum PPRECORDTYPE : ushort
        {
            Document = 1000,
            DocumentAtom = 1001,
            EndDocumentAtom = 1002,
            Slide = 1006,
            SlideAtom = 1007,
            Notes = 1008,
            NotesAtom = 1009,
            Environment = 1010,
            SlidePersistAtom = 1011,
            MainMaster = 1016,
            SlideShowSlideInfoAtom = 1017,
            SlideViewInfo = 1018,
            GuideAtom = 1019,
            ViewInfoAtom = 1021,
            SlideViewInfoAtom = 1022,
            VbaInfo = 1023,
            VbaInfoAtom = 1024,
            SlideShowDocInfoAtom = 1025,
            Summary = 1026,
            DocRoutingSlipAtom = 1030,
            OutlineViewInfo = 1031,
            SorterViewInfo = 1032,
            ExternalObjectList = 1033,
            ExternalObjectListAtom = 1034,
            DrawingGroup = 1035,
            Drawing = 1036,
            GridSpacing10Atom = 1037,
            RoundTripTheme12Atom = 1038,
            RoundTripColorMapping12Atom = 1039,
            NamedShows = 1040,
            NamedShow = 1041,
            NamedShowSlidesAtom = 1042,
            NotesTextViewInfo9 = 1043,
            NormalViewSetInfo9 = 1044,
            NormalViewSetInfo9Atom = 1045,
            RoundTripOriginalMainMasterId12Atom = 1052,
            RoundTripCompositeMasterId12Atom = 1053,
            RoundTripContentMasterInfo12Atom = 1054,
            RoundTripShapeId12Atom = 1055,
            RoundTripHFPlaceholder12Atom = 1056,
            RoundTripContentMasterId12Atom = 1058,
            RoundTripOArtTextStyles12Atom = 1059,
            RoundTripHeaderFooterDefaults12Atom = 1060,
            RoundTripDocFlags12Atom = 1061,
            RoundTripShapeCheckSumForCL12Atom = 1062,
            RoundTripNotesMasterTextStyles12Atom = 1063,
            RoundTripCustomTableStyles12Atom = 1064,
            List = 2000,
            FontCollection = 2005,
            FontCollection10 = 2006,
            BookmarkCollection = 2019,
            SoundCollection = 2020,
            SoundCollectionAtom = 2021,
            Sound = 2022,
            SoundDataBlob = 2023,
            BookmarkSeedAtom = 2025,
            ColorSchemeAtom = 2032,
            BlipCollection9 = 2040,
            BlipEntity9Atom = 2041,
            ExternalObjectRefAtom = 3009,
            PlaceholderAtom = 3011,
            ShapeAtom = 3035,
            ShapeFlags10Atom = 3036,
            RoundTripNewPlaceholderId12Atom = 3037,
            OutlineTextRefAtom = 3998,
            TextHeaderAtom = 3999,
            TextCharsAtom = 4000,
            StyleTextPropAtom = 4001,
            MasterTextPropAtom = 4002,
            TextMasterStyleAtom = 4003,
            TextCharFormatExceptionAtom = 4004,
            TextParagraphFormatExceptionAtom = 4005,
            TextRulerAtom = 4006,
            TextBookmarkAtom = 4007,
            TextBytesAtom = 4008,
            TextSpecialInfoDefaultAtom = 4009,
            TextSpecialInfoAtom = 4010,
            DefaultRulerAtom = 4011,
            StyleTextProp9Atom = 4012,
            TextMasterStyle9Atom = 4013,
            OutlineTextProps9 = 4014,
            OutlineTextPropsHeader9Atom = 4015,
            TextDefaults9Atom = 4016,
            StyleTextProp10Atom = 4017,
            TextMasterStyle10Atom = 4018,
            OutlineTextProps10 = 4019,
            TextDefaults10Atom = 4020,
            OutlineTextProps11 = 4021,
            StyleTextProp11Atom = 4022,
            FontEntityAtom = 4023,
            FontEmbedDataBlob = 4024,
            CString = 4026,
            MetaFile = 4033,
            ExternalOleObjectAtom = 4035,
            Kinsoku = 4040,
            Handout = 4041,
            ExternalOleEmbed = 4044,
            ExternalOleEmbedAtom = 4045,
            ExternalOleLink = 4046,
            BookmarkEntityAtom = 4048,
            ExternalOleLinkAtom = 4049,
            KinsokuAtom = 4050,
            ExternalHyperlinkAtom = 4051,
            ExternalHyperlink = 4055,
            SlideNumberMetaCharAtom = 4056,
            HeadersFooters = 4057,
            HeadersFootersAtom = 4058,
            TextInteractiveInfoAtom = 4063,
            ExternalHyperlink9 = 4068,
            RecolorInfoAtom = 4071,
            ExternalOleControl = 4078,
            SlideListWithText = 4080,
            AnimationInfoAtom = 4081,
            InteractiveInfo = 4082,
            InteractiveInfoAtom = 4083,
            UserEditAtom = 4085,
            CurrentUserAtom = 4086,
            DateTimeMetaCharAtom = 4087,
            GenericDateMetaCharAtom = 4088,
            HeaderMetaCharAtom = 4089,
            FooterMetaCharAtom = 4090,
            ExternalOleControlAtom = 4091,
            ExternalMediaAtom = 4100,
            ExternalVideo = 4101,
            ExternalAviMovie = 4102,
            ExternalMciMovie = 4103,
            ExternalMidiAudio = 4109,
            ExternalCdAudio = 4110,
            ExternalWavAudioEmbedded = 4111,
            ExternalWavAudioLink = 4112,
            ExternalOleObjectStg = 4113,
            ExternalCdAudioAtom = 4114,
            ExternalWavAudioEmbeddedAtom = 4115,
            AnimationInfo = 4116,
            RtfDateTimeMetaCharAtom = 4117,
            ExternalHyperlinkFlagsAtom = 4120,
            ProgTags = 5000,
            ProgStringTag = 5001,
            ProgBinaryTag = 5002,
            BinaryTagDataBlob = 5003,
            PrintOptionsAtom = 6000,
            PersistDirectoryAtom = 6002,
            PresentationAdvisorFlags9Atom = 6010,
            HtmlDocInfo9Atom = 6011,
            HtmlPublishInfoAtom = 6012,
            HtmlPublishInfo9 = 6013,
            BroadcastDocInfo9 = 6014,
            BroadcastDocInfo9Atom = 6015,
            EnvelopeFlags9Atom = 6020,
            EnvelopeData9Atom = 6021,
            VisualShapeAtom = 11003,
            HashCodeAtom = 11008,
            VisualPageAtom = 11009,
            BuildList = 11010,
            BuildAtom = 11011,
            ChartBuild = 11012,
            ChartBuildAtom = 11013,
            DiagramBuild = 11014,
            DiagramBuildAtom = 11015,
            ParaBuild = 11016,
            ParaBuildAtom = 11017,
            LevelInfoAtom = 11018,
            RoundTripAnimationAtom12Atom = 11019,
            RoundTripAnimationHashAtom12Atom = 11021,
            Comment10 = 12000,
            Comment10Atom = 12001,
            CommentIndex10 = 12004,
            CommentIndex10Atom = 12005,
            LinkedShape10Atom = 12006,
            LinkedSlide10Atom = 12007,
            SlideFlags10Atom = 12010,
            SlideTime10Atom = 12011,
            DiffTree10 = 12012,
            Diff10 = 12013,
            Diff10Atom = 12014,
            SlideListTableSize10Atom = 12015,
            SlideListEntry10Atom = 12016,
            SlideListTable10 = 12017,
            CryptSession10Container = 12052,
            FontEmbedFlags10Atom = 13000,
            FilterPrivacyFlags10Atom = 14000,
            DocToolbarStates10Atom = 14001,
            PhotoAlbumInfo10Atom = 14002,
            SmartTagStore11Container = 14003,
            RoundTripSlideSyncInfo12 = 14100,
            RoundTripSlideSyncInfoAtom12 = 14101,
            TimeConditionContainer = 61733,
            TimeNode = 61735,
            TimeCondition = 61736,
            TimeModifier = 61737,
            TimeBehaviorContainer = 61738,
            TimeAnimateBehaviorContainer = 61739,
            TimeColorBehaviorContainer = 61740,
            TimeEffectBehaviorContainer = 61741,
            TimeMotionBehaviorContainer = 61742,
            TimeRotationBehaviorContainer = 61743,
            TimeScaleBehaviorContainer = 61744,
            TimeSetBehaviorContainer = 61745,
            TimeCommandBehaviorContainer = 61746,
            TimeBehavior = 61747,
            TimeAnimateBehavior = 61748,
            TimeColorBehavior = 61749,
            TimeEffectBehavior = 61750,
            TimeMotionBehavior = 61751,
            TimeRotationBehavior = 61752,
            TimeScaleBehavior = 61753,
            TimeSetBehavior = 61754,
            TimeCommandBehavior = 61755,
            TimeClientVisualElement = 61756,
            TimePropertyList = 61757,
            TimeVariantList = 61758,
            TimeAnimationValueList = 61759,
            TimeIterateData = 61760,
            TimeSequenceData = 61761,
            TimeVariant = 61762,
            TimeAnimationValue = 61763,
            TimeExtTimeNodeContainer = 61764,
            TimeSubEffectContainer = 61765
        }

        /// <summary>
        /// Each record header here is 8 bytes: 2 bytes this code ignores, a 2-byte type and a
        /// 4-byte body length. It is used both to read top-level headers and as the sliding-window
        /// width in ParseRecordBytes.
        /// </summary>
        private const int RECORD_HEADER_SIZE = 8;

        public PPTExtractor(IO.SyncData syncData) : base(syncData)
        {
        }

        /// <summary>
        /// Tags the result with the Ppt extension; nothing in the file's content is checked here.
        /// </summary>
        public override void SetIdentifiedType(IScannedDataBuilder responseBuilder)
        {
            responseBuilder.SetIdentifiedType(FileNameExtension.Ppt);
        }

        public override void ExtractPlainText(IScannedDataBuilder responseBuilder)
        {
            // The Current User stream is read first because the encryption verdict comes from it;
            // the document stream is never opened for an encrypted file.
            var currentUser = compoundRoot.GetStream("Current User").GetData();
            if (IsEncrypted(currentUser))
            {
                responseBuilder.MarkAsEncrypted();
            }
            else if (syncData.HasAttachmentScanning == true)
            {
                // Only reached when the file is not encrypted and scanning is enabled, so the
                // document stream is read only when its text is wanted.
                var pptDocumentBytes = compoundRoot.GetStream("PowerPoint Document").GetData();
                // An empty string is still passed to SetPlainText when no text atoms are found.
                var plainText = ExtractPlainText(pptDocumentBytes);
                responseBuilder.SetPlainText(plainText);
            }
        }

        /// <summary>
        /// Skips the first twelve bytes of the Current User data (two 16-bit and two 32-bit fields)
        /// and compares the next little-endian 32-bit value with RT_CRYPTSESSION10. The input needs
        /// at least 16 bytes; with fewer, BinaryReader throws EndOfStreamException rather than this
        /// method returning false.
        /// </summary>
        private bool IsEncrypted(byte[] userBytes)
        {
            var isEncrypted = false;

            // The bytes are copied into a stream from the stream manager so BinaryReader can read
            // them; the using blocks dispose both the reader and the stream.
            using (var memoryStream = IO.StreamManagerSingleton.Instance.GetStream("PPTUserStream"))
            {
                memoryStream.Write(userBytes, 0, userBytes.Length);
                // Rewinds after the write; otherwise the reader would start at the end and throw
                // on its first read.
                memoryStream.Position = 0;

                using (var binaryReader = new BinaryReader(memoryStream))
                {
                    // struct: https://msdn.microsoft.com/en-us/library/dd944641(v=office.12).aspx
                    binaryReader.ReadUInt16();
                    // Together with the read above, these reads only advance past twelve bytes;
                    // their values play no part in the check.
                    binaryReader.ReadUInt16();
                    binaryReader.ReadUInt32();
                    binaryReader.ReadUInt32();

                    // Ensure first record type is RT_CRYPTSESSION10.
                    var recordType = binaryReader.ReadUInt32();
                    const uint RT_CRYPTSESSION10 = 0xF3D1C4DF;
                    // Only an exact match counts; any other value leaves the file treated as
                    // unencrypted.
                    isEncrypted = recordType == RT_CRYPTSESSION10;
                }
            }

            return isEncrypted;
        }

        /// <summary>
        /// Walks docBytes as consecutive top-level records. For each one it reads an 8-byte header,
        /// clamps the declared length to what is left, reads that many bytes as the body and hands
        /// the body to ParseRecordBytes. The loop ends once the stream position reaches the array
        /// length, so the last body may be cut short but is still parsed.
        /// </summary>
        private string ExtractPlainText(byte[] docBytes)
        {
            var strBuilder = new StringBuilder();

            using (var memoryStream = IO.StreamManagerSingleton.Instance.GetStream("PPTDocStream"))
            {
                memoryStream.Write(docBytes, 0, docBytes.Length);
                memoryStream.Position = 0;
                using (var binaryReader = new BinaryReader(memoryStream))
                {
                    do
                    {
                        var recordHeader = new PPRecordHeader(binaryReader.ReadBytes(RECORD_HEADER_SIZE));
                        // Counts the bytes after the header, using docBytes.Length as the end of
                        // the data.
                        var remaining = docBytes.Length - binaryReader.BaseStream.Position;
                        // A declared length past the end is replaced by everything that is left.
                        // So is one above int.MaxValue, which PPRecordHeader's cast turned
                        // negative. Example: 1000 bytes in total, position 8 after the header,
                        // declared 5000 → remaining is 992, so 992 bytes are read and the loop
                        // then ends.
                        var recordSize = recordHeader.RecordSize < 0 || recordHeader.RecordSize > remaining
                            ? (int)remaining
                            : recordHeader.RecordSize;
                        var currentBytes = binaryReader.ReadBytes(recordSize);

                        // skip the Main Master record
                        if (recordHeader.RecordType == PPRECORDTYPE.MainMaster)
                        {
                            // The body has already been read, so skipping here still leaves the
                            // reader at the next record. In a do-while, continue jumps to the loop
                            // condition, so a main master at the very end also ends the loop
                            // normally.
                            continue;
                        }

                        // Each body is parsed on its own, so a header window that would cross from
                        // one top-level body into the next is never tested.
                        var parsedText = ParseRecordBytes(currentBytes);
                        // Records without text atoms return an empty string and add nothing, so no
                        // stray separator appears for them.
                        if (!string.IsNullOrEmpty(parsedText))
                        {
                            strBuilder.Append(parsedText);
                        }

                    } while (binaryReader.BaseStream.Position < docBytes.Length);
                }
            }

            return strBuilder.ToString();
        }

        /// <summary>
        /// Ignores the record tree and instead tries every byte offset i as a possible 8-byte
        /// header. A candidate is accepted when its type is TextBytesAtom or TextCharsAtom and its
        /// declared length fits in the body. After a match, scanning resumes at i + 1 rather than
        /// after the text, so bytes inside text already taken are also tested as headers.
        /// </summary>
        private static string ParseRecordBytes(byte[] bytes)
        {
            // The span lets each window and text body be sliced out by offset; ToArray still
            // copies each slice into a new array.
            Span<byte> byteSpan = bytes;
            var strBuilder = new StringBuilder();
            // The bound keeps each 8-byte window inside the array, and a body of 8 bytes or fewer
            // gives no iterations and an empty result. Because the test is strict, the window
            // starting exactly at Length − 8 is not tried; it could only hold a zero-length atom.
            for (var i = 0; i < bytes.Length - RECORD_HEADER_SIZE; i++)
            {
                var spanSlice = byteSpan.Slice(i, RECORD_HEADER_SIZE);
                // A header object is created for every offset, so a body of n bytes costs about n
                // − 8 small allocations.
                var recordHeader = new PPRecordHeader(spanSlice.ToArray());

                // Matching uses the 16-bit type alone; the first two bytes of the window are not
                // checked. Any byte pair at window offsets 2–3 equal to 4000 or 4008 therefore
                // qualifies.
                if (Enum.IsDefined(typeof(PPRECORDTYPE), recordHeader.RecordType) && (recordHeader.RecordType == PPRECORDTYPE.TextBytesAtom || recordHeader.RecordType == PPRECORDTYPE.TextCharsAtom))
                {
                    var dataOffset = i + RECORD_HEADER_SIZE;
                    // Rejects lengths that would run past the body; a negative value comes from a
                    // declared length above int.MaxValue. Example: a 30-byte body with a match at
                    // i = 10 gives dataOffset 18, so at most 12 bytes may be declared. A length of
                    // 13 or more skips this candidate, and scanning goes on at i = 11.
                    if (recordHeader.RecordSize < 0 || recordHeader.RecordSize > bytes.Length - dataOffset)
                    {
                        continue;
                    }

                    var currentBytes = byteSpan.Slice(dataOffset, recordHeader.RecordSize).ToArray();
                    // A TextCharsAtom holds UTF-16LE and is decoded with Encoding.Unicode; an odd
                    // length leaves a trailing byte that the decoder turns into a replacement
                    // character. A TextBytesAtom holds one byte per character and is decoded as
                    // ISO-8859-1, which maps each byte to the code point of the same value.
                    strBuilder.Append(recordHeader.RecordType == PPRECORDTYPE.TextCharsAtom
                        ? Encoding.Unicode.GetString(currentBytes)
                        : Encoding.GetEncoding("ISO-8859-1").GetString(currentBytes));
                    // A space after each atom keeps words from neighbouring atoms apart, so the
                    // result ends with a space whenever any text was found.
                    strBuilder.Append(" ");
                }
            }

            return strBuilder.ToString();
        }

        /// <summary>
        /// Decoded view of the first 8 bytes of a record. The array must hold at least 8 bytes, or
        /// BitConverter throws.
        /// </summary>
        private class PPRecordHeader
        {
            public readonly PPRECORDTYPE RecordType;
            /// <summary>
            /// Signed so it fits the slicing and reading APIs; stored values above int.MaxValue
            /// wrap negative, and both callers test for that.
            /// </summary>
            public int RecordSize;

            public PPRecordHeader(byte[] bytes)
            {
                // The type is the 16-bit value at offset 2; bytes 0 and 1 are never read.
                RecordType = (PPRECORDTYPE)BitConverter.ToUInt16(bytes, 2);
                // The 32-bit length at offset 4 is cast to int without a check, so 0x80000000 and
                // above become negative.
                RecordSize = (int)BitConverter.ToUInt32(bytes, 4);
            }
        }
    }
}
