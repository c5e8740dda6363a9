using System.Collections.Generic;
namespace Mivoza.Pdf.Pcl
{
    internal partial class TiffFaxDecoder
    {
        private const int logID = 1;
        private const byte childWindow = 0;
        private const byte optionsMap = 1;
        private const byte fontInitialized = 2;
        private const byte currentHandler = 3;
        private const byte logToken = 4;
        private const byte keywordsCount = 5;
        private const byte valuesHandle = 6;
        private const byte activeValues = 7;
        private const byte activeQuery = 8;
        private const byte handlerLength = 9;
        private const byte versionInstance = 10;
        private const byte firstLine = 11;
        private const byte childTimer = 12;
        private int valuesList;
        private int valuesPosition;
        private int nextOutput;
        private List<byte[]> userDataEnabled;
        private int childKeywords;
        private int cancelCache;
        private byte[] pathDisposed;
        private FaxCodingState messageCollection;
        private int rootNames;
        private int wrapperToken;
        private int dataCount;
        private int[] outputCache;
        private int captionCache;
        private int rootCaption;
        private int syncObjectToken;
        private int urlHandle;
        private int categoryCache;
        private int pathHeader;
        private int managerEnabled;
        private bool currentVersion;
        private byte[] nextColor;
        private int versionAvailable;
        private int currentUrl;
        private int lineCount;
        private byte[] logInstance;
        private int firstName;
        private TiffCompression timerInitialized;
        private TiffCompression lineHeader;
        private int colorAvailable;
        private int urlInitialized;
        private byte[] parentCaption;
        /// <summary>
        /// The parameters reuse the names of the class constants. Inside this constructor those
        /// names mean the arguments, not the constants.
        /// </summary>
        internal TiffFaxDecoder(TiffCompression logID, int childWindow, int optionsMap, int fontInitialized, List<byte[]> currentHandler, int logToken)
        {
            lineHeader = logID;
            valuesList = childWindow;
            valuesPosition = optionsMap;
            nextOutput = fontInitialized;
            // Keeps a reference to the caller's list without copying it, so later changes the
            // caller makes to that list show up here.
            userDataEnabled = currentHandler;
            childKeywords = logToken;
            // Divides childWindow by eight, rounding up, so a partial last byte still gets
            // counted. For example, 10 gives 2, 16 gives 2, 17 gives 3 and 0 gives 0. This assumes
            // childWindow is not negative and is small enough that adding 7 cannot overflow.
            cancelCache = (childWindow + 7) / 8;
        }

        /// <summary>
        /// Decodes the Group 4 (T.6) coded strips into rows of one bit per pixel, 1 for black (as
        /// CcittEncoder takes them), each row starting on a byte boundary. Strips coded least significant bit first (fill order 2)
        /// are read in reverse bit order. blackIs1 is true for a white-is-zero frame, whose black runs
        /// are black; in a black-is-zero frame the white runs (0 bits) are the black pixels.
        /// </summary>
        internal Mivoza.Pdf.Core.PdfBlockStream DetachTextFile(bool blackIs1)
        {
            Mivoza.Pdf.Core.PdfBlockStream result = new Mivoza.Pdf.Core.PdfBlockStream();
            int rowsLeft = valuesPosition;
            for (int i = 0; i < userDataEnabled.Count && rowsLeft > 0; i++)
            {
                int rows = nextOutput > 0 && nextOutput < rowsLeft ? nextOutput : rowsLeft;
                byte[] strip = userDataEnabled[i];
                if (childKeywords == 2)
                {
                    strip = (byte[])strip.Clone();
                    BitMiracle.LibTiff.Classic.Tiff.ReverseBits(strip, strip.Length);
                }

                Mivoza.Pdf.Core.Cos.PdfCosDictionary decodeParams = new Mivoza.Pdf.Core.Cos.PdfCosDictionary();
                decodeParams[Mivoza.Pdf.Core.PdfNames.K] = new Mivoza.Pdf.Core.Cos.PdfCosNumber(-1);
                decodeParams[Mivoza.Pdf.Core.PdfNames.Columns] = new Mivoza.Pdf.Core.Cos.PdfCosNumber(valuesList);
                decodeParams[Mivoza.Pdf.Core.PdfNames.Rows] = new Mivoza.Pdf.Core.Cos.PdfCosNumber(rows);
                decodeParams[Mivoza.Pdf.Core.PdfNames.BlackIs1] = new Mivoza.Pdf.Core.Cos.PdfCosBoolean(blackIs1);
                CcittFaxDecoder decoder = new CcittFaxDecoder(decodeParams);
                decoder.Decode(new System.IO.MemoryStream(strip), result);
                rowsLeft -= rows;
            }

            result.Position = 0;
            return result;
        }
    }
}
