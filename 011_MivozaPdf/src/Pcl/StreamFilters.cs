/*
 * Decodes PDF stream data through a chain of named filters, undoes PNG and TIFF predictors, and
 * reassembles interlaced PNG rows. Decode walks the filter array in order and ping-pongs between
 * two PdfBlockStream buffers, so each filter reads the previous filter's output. The hex, base-85
 * and run-length filters are implemented here. Fax, JBIG2, DCT, JPX and LZW go to separate decoder
 * classes, and Flate goes to a ZlibCoder. All the helpers read from a Stream and append to a
 * PdfBlockStream. The text, run-length, inflate and predictor entry points rewind their output to
 * 0 when done.
 */
using System;
using System.IO;

using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Pcl
{
    internal class StreamFilters
    {
        /// <summary>
        /// When filters is null or empty, the result is the input itself, or null if the input is
        /// not a PdfBlockStream. Otherwise it is a decoded buffer rewound to 0.
        /// </summary>
        internal static PdfBlockStream Decode(Stream input, PdfCosArray filters, PdfCosArray decodeParams)
        {
            PdfBlockStream output = new PdfBlockStream();
            Decode(input, filters, decodeParams, false, ref output);
            return output;
        }

        /// <summary>
        /// Filters run in array order, and decodeParams is indexed in step with filters, so entry i
        /// holds the parameters for filter i. inlineImage switches Flate to a partial inflate and
        /// is also passed to the DCT decoder.
        /// </summary>
        internal static void Decode(Stream input, PdfCosArray filters, PdfCosArray decodeParams, bool inlineImage,
                                          ref PdfBlockStream output)
        {
            Stream result = input;
            if (filters != null && filters.Length > 0)
            {
                // source starts as the caller's stream. It is replaced by a new buffer before any
                // SetLength(0) can reach it, so the input is never truncated.
                PdfBlockStream source = input as PdfBlockStream;
                PdfBlockStream destination = new PdfBlockStream();
                PdfBlockStream swap = null;
                bool swapBuffers = true;
                bool decoded = false;
                for (int i = 0; i < filters.Length; i++)
                {
                    // Before each filter after the first, the previous destination becomes the new
                    // source and the old source buffer is emptied for reuse. This is skipped when
                    // the previous filter was unrecognised and wrote nothing.
                    if (i > 0)
                    {
                        if (swapBuffers)
                        {
                            // If source is still the caller's stream, a fresh buffer takes its
                            // place, so the SetLength(0) below empties that buffer and not the
                            // input.
                            if (source == input)
                            {
                                source = new PdfBlockStream();
                            }
                            swap = source;
                            source = destination;
                            destination = swap;
                            destination.SetLength(0L, false);
                        }
                    }
                    swapBuffers = true;
                    // Names are compared with their leading slash, and both the full and the
                    // abbreviated filter names are accepted.
                    string filter = filters[i].ToString();
                    if (filter == "/ASCIIHexDecode" || filter == "/AHx")
                    {
                        AsciiHexDecode(source, destination);
                        decoded = true;
                    }
                    else if (filter == "/ASCII85Decode" || filter == "/A85")
                    {
                        Ascii85Decode(source, destination);
                        decoded = true;
                    }
                    else if (filter == "/RunLengthDecode" || filter == "/RL")
                    {
                        RunLengthDecode(source, destination);
                        decoded = true;
                    }
                    else if (filter == "/FlateDecode" || filter == "/Fl")
                    {
                        // Inline image data has no stated length. The partial inflate stops at the
                        // end of the compressed data and leaves input positioned just after it.
                        if (inlineImage)
                        {
                            InflatePartial(source, destination);
                        }
                        else
                        {
                            FlateDecode(source, destination);
                        }
                        // A parameters dictionary means a predictor must be removed. The buffers
                        // are swapped once more in this same iteration, so UndoPredictor reads the
                        // inflated bytes and writes into the other buffer, and destination still
                        // holds the latest result, as the loop expects.
                        PdfCosDictionary parameters = decodeParams[i] as PdfCosDictionary;
                        if (parameters != null)
                        {
                            if (source == input)
                            {
                                source = new PdfBlockStream();
                            }
                            swap = source;
                            source = destination;
                            destination = swap;
                            destination.SetLength(0L, false);
                            UndoPredictor(source, parameters, destination);
                        }
                        decoded = true;
                    }
                    else if (filter == "/CCITTFaxDecode" || filter == "/CCF")
                    {
                        CcittFaxDecoder faxDecoder = new CcittFaxDecoder(decodeParams[i] as PdfCosDictionary);
                        faxDecoder.Decode(source, destination);
                        decoded = true;
                    }
                    else if (filter == "/JBIG2Decode" || filter == "/JBIG2")
                    {
                        // A JBIG2 failure is absorbed by emptying destination, so later filters
                        // and the caller see zero bytes instead of an exception.
                        try
                        {
                            Jbig2Decoder jbig2Decoder = new Jbig2Decoder(decodeParams[i] as PdfCosDictionary);
                            jbig2Decoder.Decode(source, destination);
                        }
                        catch
                        {
                            destination.SetLength(0L, false);
                        }
                        decoded = true;
                    }
                    else if (filter == "/DCTDecode" || filter == "/DCT")
                    {
                        DctDecodeFilter dctDecoder = new DctDecodeFilter(decodeParams[i] as PdfCosDictionary);
                        dctDecoder.InlineImage = inlineImage;
                        dctDecoder.Decode(source, destination, false);
                        decoded = true;
                    }
                    else if (filter == "/JPXDecode" || filter == "/JPX")
                    {
                        // As with JBIG2, a JPX failure leaves destination empty.
                        try
                        {
                            Jpeg2000Decoder jpxDecoder = new Jpeg2000Decoder();
                            jpxDecoder.Decode(source, destination);
                        }
                        catch (Exception)
                        {
                            destination.SetLength(0L, false);
                        }
                        decoded = true;
                    }
                    else if (filter == "/LZWDecode" || filter == "/LZW")
                    {
                        // The decoder is reset before use. Any exception while decoding is
                        // ignored, and destination keeps whatever was written before the failure.
                        LzwDecoder lzwDecoder = new LzwDecoder(decodeParams[i] as PdfCosDictionary);
                        lzwDecoder.InternalReset();
                        try
                        {
                            lzwDecoder.Decode(source, destination);
                        }
                        catch
                        {
                        }
                        decoded = true;
                    }
                    else
                    {
                        // An unrecognised filter is skipped. Clearing swapBuffers stops the next
                        // iteration from swapping, so the next filter reads this iteration's
                        // source, which holds the previous filter's output.
                        swapBuffers = false;
                    }
                }
                // The input comes back unchanged only when no filter was recognised and source was
                // never swapped away from it. A single unrecognised name, or two in a row, returns
                // input; any recognised filter makes the last written buffer the result.
                if (source == input && !decoded)
                {
                    result = source;
                }
                else
                {
                    result = destination;
                }
            }
            else
            {
                result = input as PdfBlockStream;
            }

            // Only decoded results are rewound here. With no filters, the caller's stream keeps
            // its position.
            if (result != null && filters != null && filters.Length > 0)
            {
                result.Position = 0L;
            }
            output = result as PdfBlockStream;
        }

        /// <summary>
        /// Each tag byte from 0 to 127 is followed by tag+1 literal bytes. A tag from 129 to 255
        /// means the next byte repeats 257-tag times, so tag 254 gives 3 copies. Tag 128 or the end
        /// of input stops decoding. A literal read that returns fewer than tag+1 bytes is written
        /// and then ends the loop.
        /// </summary>
        internal static void RunLengthDecode(Stream input, PdfBlockStream output)
        {
            byte[] buffer = new byte[128];
            int tag;
            int length = 0;
            while (true)
            {
                tag = input.ReadByte();
                if (tag == 128 || tag == -1)
                {
                    break;
                }

                if (tag < 128)
                {
                    length = input.Read(buffer, 0, tag + 1);
                    output.Write(buffer, 0, length);
                    if (length == tag + 1)
                    {
                        continue;
                    }
                    break;
                }
                else
                {
                    length = input.ReadByte();
                    if (length == -1)
                    {
                        break;
                    }

                    for (var i = 0; i < (257 - tag); i++)
                    {
                        output.WriteByte((byte) length);
                    }
                }
            }

            output.Position = 0;
        }

        /// <summary>
        /// Hex digits are paired high nibble then low nibble, and whitespace is skipped. '&gt;'
        /// ends the data, and a lone digit before it is padded with a zero nibble, so "A&gt;"
        /// yields 0xA0 and "4142&gt;" yields 0x41 0x42. Any other character stops decoding. So does
        /// the end of input, which drops an unpaired digit.
        /// </summary>
        internal static void AsciiHexDecode(Stream input, PdfBlockStream output)
        {
            int high = 0;
            int value = 0;
            int current;
            bool hasHigh = false;
            while (true)
            {
                current = input.ReadByte();
                if (current < 0x00)
                {
                    break;
                }

                if (PdfTokenizer.IsHexDigit((char) current))
                {
                    if (!hasHigh)
                    {
                        high = PdfTokenizer.HexValue((char) current);
                        hasHigh = true;
                    }
                    else
                    {
                        value = PdfTokenizer.HexValue((char) current);
                        value = (high << 4) | value;
                        output.WriteByte((byte) value);
                        hasHigh = false;
                    }
                }
                else if (current == 0x3e)
                {
                    if (!hasHigh)
                    {
                        break;
                    }

                    value = high << 4;
                    output.WriteByte((byte) value);
                    break;
                }
                else if (!PdfSyntax.IsWhiteSpace((char) current))
                {
                    break;
                }
            }
            output.Position = 0;
        }

        /// <summary>
        /// Characters from '!' (33) to 'u' (117) are base-85 digits. Each is folded in as tuple*85
        /// + (c - 33), and every fifth digit emits the tuple as four big-endian bytes. 'z' at a
        /// group boundary stands for four zero bytes, and whitespace is skipped. '~' begins the end
        /// marker and flushes a partial group. Any other character, including a 'z' inside a group,
        /// stops decoding.
        /// </summary>
        internal static void Ascii85Decode(Stream input, PdfBlockStream output)
        {
            int count = 0;
            int tuple = 0;
            while (true)
            {
                int current = input.ReadByte();
                if (current < 0)
                {
                    break;
                }

                if ((current >= 33) && (current <= 0x75))
                {
                    if (count == 4)
                    {
                        tuple = ((tuple*0x55) + (current - 33));
                        output.WriteByte((byte) ((tuple >> 0x18) & 0xff));
                        output.WriteByte((byte) ((tuple >> 0x10) & 0xff));
                        output.WriteByte((byte) ((tuple >> 8) & 0xff));
                        output.WriteByte((byte) (tuple & 0xff));
                        tuple = 0;
                        count = 0;
                    }
                    else
                    {
                        tuple = (tuple*0x55) + (current - 0x21);
                        count++;
                    }
                }
                else if ((current == 0x7a) && (count == 0))
                {
                    output.WriteByte(0);
                    output.WriteByte(0);
                    output.WriteByte(0);
                    output.WriteByte(0);
                }
                else
                {
                    if (current == 0x7e)
                    {
                        // The byte after '~' is consumed without being checked. A partial group of
                        // n digits yields n-1 bytes. The tuple is scaled as though the missing
                        // digits were present (×85³ for 2 digits, ×85² for 3, ×85 for 4), a fill
                        // value is added, and then the top bytes are taken. With one digit or none
                        // pending, nothing is written.
                        current = input.ReadByte();
                        switch (count)
                        {
                            case 0:
                            case 1:
                                break;

                            case 2:
                                tuple = (tuple*0x95eed) + 0xffffff;
                                output.WriteByte((byte) ((tuple >> 0x18) & 0xff));
                                break;

                            case 3:
                                tuple = (tuple*0x1c39) + 0xffff;
                                output.WriteByte((byte) ((tuple >> 0x18) & 0xff));
                                output.WriteByte((byte) ((tuple >> 0x10) & 0xff));
                                break;

                            case 4:
                                tuple = (tuple*0x55) + 0xff;
                                output.WriteByte((byte) ((tuple >> 0x18) & 0xff));
                                output.WriteByte((byte) ((tuple >> 0x10) & 0xff));
                                output.WriteByte((byte) ((tuple >> 8) & 0xff));
                                break;
                        }
                        break;
                    }

                    if (!PdfSyntax.IsWhiteSpace((char) current))
                    {
                        break;
                    }
                }
            }
            output.Position = 0;
        }

        /// <summary>
        /// Feeds input to a ZlibCoder that writes into output, in 4 KiB chunks until Read returns
        /// 0, then finishes and flushes the coder. The mode chooses the coder's behaviour.
        /// Exceptions inside the loop are swallowed, so output keeps whatever was produced, and it
        /// is then rewound to 0.
        /// </summary>
        private static void Inflate(Stream input, PdfBlockStream output, ZlibMode mode)
        {
            int numRead = 0x1000;
            byte[] buffer = new byte[numRead];

            ZlibCoder set = new ZlibCoder(output, mode, ZlibLevel.activeValues);
            try
            {
                numRead = input.Read(buffer, 0, numRead);
                while (numRead > 0)
                {
                    set.Write(buffer, 0, numRead);
                    numRead = input.Read(buffer, 0, 0x1000);
                }
                set.Finish();
                set.Flush();
            }
            catch
            {
            }
            output.Position = 0L;
        }

        /// <summary>
        /// Used for inline images, where the compressed bytes are followed by more content in the
        /// same stream.
        /// </summary>
        private static void InflatePartial(Stream input, PdfBlockStream output)
        {
            int size = 0x1000;
            int numRead = 0;
            byte[] buffer = new byte[size];

            ZlibCoder set = new ZlibCoder(output, ZlibMode.childWindow, ZlibLevel.activeValues);
            numRead = input.Read(buffer, 0, size);
            while (numRead > 0)
            {
                // A positive return from Write is treated as the number of bytes in this chunk
                // that the coder did not consume. Input is moved back by that count, which needs a
                // seekable stream, so the caller can go on reading right after the compressed
                // data.
                numRead = set.Write(buffer, 0, numRead);
                if (numRead > 0)
                {
                    input.Position -= numRead;
                    break;
                }

                numRead = input.Read(buffer, 0, size);
            }
            set.Finish();
            set.Flush();

            output.Position = 0L;
        }

        /// <summary>
        /// Both FlateDecode overloads inflate with ZlibMode.childWindow from the input's current
        /// position. This one allocates its own output buffer.
        /// </summary>
        internal static PdfBlockStream FlateDecode(Stream input)
        {
            PdfBlockStream output = new PdfBlockStream();
            Inflate(input, output, ZlibMode.childWindow);
            return output;
        }

        internal static void FlateDecode(Stream input, PdfBlockStream output)
        {
            Inflate(input, output, ZlibMode.childWindow);
        }

        /// <summary>
        /// Both FlateEncode overloads rewind input to 0 first, then run the same coder loop with
        /// ZlibMode.logID, so the whole stream is processed wherever the caller left its position.
        /// </summary>
        internal static PdfBlockStream FlateEncode(Stream input)
        {
            input.Position = 0L;
            PdfBlockStream output = new PdfBlockStream();
            Inflate(input, output, ZlibMode.logID);
            return output;
        }

        internal static void FlateEncode(Stream input, PdfBlockStream output)
        {
            input.Position = 0L;
            Inflate(input, output, ZlibMode.logID);
        }

        /// <summary>
        /// Settings default to Predictor 0, BitsPerComponent 8, Colors 1 and Columns 1. rowLength
        /// is the packed row size rounded up to whole bytes, and bytesPerpixel is the pixel size
        /// rounded up. Three 8-bit colours over 100 columns give 300 and 3; one 1-bit colour over
        /// 10 columns gives 2 and 1.
        /// </summary>
        internal static void UndoPredictor(Stream input, PdfCosDictionary decodeParams, PdfBlockStream output)
        {
            int predictor = decodeParams.GetKeyValueAsInteger("/Predictor", 0);
            int bitsPerComponent = decodeParams.GetKeyValueAsInteger("/BitsPerComponent", 8);
            int colors = decodeParams.GetKeyValueAsInteger("/Colors", 1);
            int columns = decodeParams.GetKeyValueAsInteger("/Columns", 1);

            int rowLength = 0;
            int bytesPerpixel = 0;
            long bitsPerPixel = (long) bitsPerComponent * colors;
            // Non-positive settings, or sizes that would not fit in an int, fall back to predictor
            // 1, a plain copy. This keeps row buffers from being sized from bad values.
            if (bitsPerComponent < 1 || colors < 1 || columns < 1 || bitsPerPixel > int.MaxValue ||
                ((bitsPerPixel * columns) + 7) / 8 > int.MaxValue)
            {
                predictor = 1;
            }
            else
            {
                rowLength = (int) (((bitsPerPixel * columns) + 7) / 8);
                bytesPerpixel = (int) ((bitsPerPixel + 7) / 8);
            }

            switch (predictor)
            {
                // Predictor 0 hands the whole block stream to WriteTo, while predictor 1 copies
                // from the current position through a 64 KiB buffer.
                case 0:
                    (input as PdfBlockStream).WriteTo(output);
                    break;
                case 1:
                    byte[] body = new byte[1<<16];
                    int read;
                    while ((read = input.Read(body, 0, body.Length)) > 0)
                    {
                        output.Write(body, 0, read);
                    }
                    break;
                case 2:
                    ApplyTiffPredictor(input, rowLength, columns, colors, bitsPerComponent, output);
                    break;
                // All PNG predictor values share one path, because each row carries its own
                // filter-type byte that picks the algorithm. A predictor value not listed here
                // writes nothing, so output stays empty.
                case 10:
                case 11:
                case 12:
                case 13:
                case 14:
                case 15:
                    ApplyPngPredictor(input, rowLength, bytesPerpixel, output);
                    break;
            }
            output.Position = 0;
        }

        /// <summary>
        /// TIFF predictor 2 stores each sample as a difference from the previous sample of the same
        /// colour component in the row, so the running value is added back modulo
        /// 2^bitsPerComponent. With 8 bits and 1 colour, stored bytes 10, 5, 3 decode to 10, 15,
        /// 18; 250 followed by 10 gives 260 % 256 = 4.
        /// </summary>
        private static void ApplyTiffPredictor(Stream input, int rowLength, int columns, int colors, int bitsPerComponent, PdfBlockStream output)
        {
            byte[] row = new byte[rowLength];
            byte[] decoded = new byte[rowLength];
            int read;
            int[] previous = new int[colors];
            int component = 0;
            for (; component < colors; component++)
            {
                previous[component] = 0;
            }
            while (true)
            {
                // Only whole rows are decoded. A short final read ends the method, and its bytes
                // are dropped.
                read = input.Read(row, 0, row.Length);
                if (read < row.Length)
                {
                    return;
                }
                Array.Clear(decoded, 0, decoded.Length);
                for (int column = 0; column < columns; column++)
                {
                    for (component = 0; component < colors; component++)
                    {
                        int sample = 0;
                        // position indexes the sample within the row. For sub-byte depths, the
                        // byte is position divided by samples per byte, with earlier samples in
                        // the higher bits; a 4-bit sample at position 3 is the low nibble of byte
                        // 1. Depths other than 1, 2, 4 and 8 neither read nor write, so their rows
                        // come out as zeros.
                        int position = (column*colors) + component;
                        switch (bitsPerComponent)
                        {
                            case 1:
                                sample = (row[position >> 3] >> (7 - (position & 7))) & 1;
                                break;

                            case 2:
                                sample = (row[position >> 2] >> ((3 - (position & 3))*2)) & 3;
                                break;

                            case 4:
                                sample = (row[position >> 1] >> ((1 - (position & 1))*4)) & 15;
                                break;

                            case 8:
                                sample = row[position];
                                break;
                        }
                        int sum = sample + previous[component];
                        int value = sum%(1 << bitsPerComponent);
                        switch (bitsPerComponent)
                        {
                            case 1:
                                decoded[position >> 3] = (byte) (decoded[position >> 3] | (value << (7 - (position & 7))));
                                break;

                            case 2:
                                decoded[position >> 2] = (byte) (decoded[position >> 2] | (value << ((3 - (position & 3))*2)));
                                break;

                            case 4:
                                decoded[position >> 1] = (byte) (decoded[position >> 1] | (value << ((1 - (position & 1))*4)));
                                break;

                            case 8:
                                decoded[position] = (byte) value;
                                break;
                        }
                        previous[component] = value;
                    }
                }
                output.Write(decoded, 0, decoded.Length);
                // The running differences restart from zero on every row.
                Array.Clear(previous, 0, previous.Length);
            }
        }

        /// <summary>
        /// Each row is one filter-type byte followed by rowLength filtered bytes. It is rebuilt
        /// from row (the raw bytes), current (the rebuilt bytes to its left) and previous (the
        /// rebuilt row above), which is all zeros for the first row. Bytes in the first pixel have
        /// no left neighbour and use 0 in its place.
        /// </summary>
        private static void ApplyPngPredictor(Stream input, int rowLength, int bytesPerPixel, PdfBlockStream output)
        {
            byte[] row = new byte[rowLength];
            byte[] current = new byte[rowLength];
            byte[] previous = new byte[rowLength];

            // Decoding always starts from the beginning of input, whatever its position on entry.
            input.Position = 0;

            int filterType = 0;
            bool more = true;
            while (more)
            {
                // At the end of input, ReadByte gives -1, which falls to the default case and ends
                // decoding. A filter type above 4 ends decoding the same way.
                filterType = input.ReadByte();
                int length = input.Read(row, 0, rowLength);
                int i;
                switch (filterType)
                {
                    case 0:
                        Buffer.BlockCopy(row, 0, current, 0, rowLength);
                        Buffer.BlockCopy(current, 0, previous, 0, rowLength);
                        break;

                    // Sub filter: each byte adds the rebuilt byte one pixel to its left.
                    case 1:
                        for (i = 0; i < bytesPerPixel; i++)
                        {
                            current[i] = row[i];
                        }
                        for (i = bytesPerPixel; i < rowLength; i++)
                        {
                            current[i] = (byte) (row[i] + current[i - bytesPerPixel]);
                        }
                        Array.Copy(current, previous, rowLength);
                        break;

                    // Up filter: each byte adds the rebuilt byte directly above it.
                    case 2:
                        for (i = 0; i < rowLength; i++)
                        {
                            current[i] = (byte) (row[i] + previous[i]);
                        }
                        Array.Copy(current, previous, rowLength);
                        break;

                    // Average filter: each byte adds the floor of the mean of left and above. For
                    // example, raw 10 with left 7 and above 4 gives 10 + 5 = 15.
                    case 3:
                        for (i = 0; i < bytesPerPixel; i++)
                        {
                            current[i] = (byte) (row[i] + (previous[i]/2));
                        }
                        for (i = bytesPerPixel; i < rowLength; i++)
                        {
                            current[i] = (byte) (row[i] + ((current[i - bytesPerPixel] + previous[i])/2));
                        }
                        Array.Copy(current, previous, rowLength);
                        break;

                    // Paeth filter: each byte adds whichever of left, above or upper-left
                    // PaethPredictor picks, with 0 standing in for neighbours left of the first
                    // pixel.
                    case 4:
                        for (i = 0; i < bytesPerPixel; i++)
                        {
                            current[i] = (byte) (row[i] + PaethPredictor(0, previous[i], 0));
                        }
                        for (i = bytesPerPixel; i < rowLength; i++)
                        {
                            current[i] = (byte)
                                (row[i] +
                                 PaethPredictor(current[i - bytesPerPixel], previous[i], previous[i - bytesPerPixel]));
                        }
                        Array.Copy(current, previous, rowLength);
                        break;

                    default:
                        return;
                }
                output.Write(current, 0, rowLength);
                // A short read marks the last row. It is still written at full rowLength, so its
                // tail comes from bytes left over in the buffers.
                if (length < rowLength)
                {
                    more = false;
                }
            }
        }

        /// <summary>
        /// Undoes PNG's seven-pass Adam7 interlacing. Each pass is a smaller sub-image on its own
        /// grid; it is unfiltered separately, and then its pixels are scattered into output at
        /// their full-image positions. bytesPerPixel is used as a whole byte count per pixel. The
        /// output passed in is filled and also returned.
        /// </summary>
        internal static PdfBlockStream DecodeInterlacedPng(Stream input, int width, int height, int bytesPerPixel,
                                                   PdfBlockStream output)
        {
            // Each pass size counts the grid columns or rows that fall inside the image, as (size
            // - start) / step + 1. For width 10: pass 0 (columns 0 and 8) has 2, pass 1 (column 4)
            // has 1, pass 2 (columns 0, 4, 8) has 3, pass 3 (columns 2, 6) has 2, pass 4 has 5,
            // pass 5 (odd columns) has 5, and pass 6 has all 10.
            int[] passWidths = new int[7];
            int[] passHeights = new int[7];
            passWidths[0] = ((width - 1)/8) + 1;
            passHeights[0] = ((height - 1)/8) + 1;
            passWidths[1] = ((width - 5)/8) + 1;
            passHeights[1] = ((height - 1)/8) + 1;
            passWidths[2] = ((width - 1)/4) + 1;
            passHeights[2] = ((height - 5)/8) + 1;
            passWidths[3] = ((width - 3)/4) + 1;
            passHeights[3] = ((height - 1)/4) + 1;
            passWidths[4] = ((width - 1)/2) + 1;
            passHeights[4] = ((height - 3)/4) + 1;
            passWidths[5] = ((width - 2)/2) + 1;
            passHeights[5] = ((height - 1)/2) + 1;
            passWidths[6] = width;
            passHeights[6] = ((height - 2)/2) + 1;
            PdfBlockStream stream = new PdfBlockStream();
            // Each pass gets fresh zeroed buffers, so its first row is filtered against zeros. The
            // unfiltered passes are written back to back into stream.
            for (int i = 0; i < 7; i++)
            {
                int rowLength = passWidths[i]*bytesPerPixel;
                byte[] row = new byte[rowLength];
                byte[] current = new byte[rowLength];
                byte[] previous = new byte[rowLength];
                int rowIndex = 0;
                int filterType = 0;
                while (rowIndex < passHeights[i])
                {
                    filterType = input.ReadByte();
                    input.Read(row, 0, rowLength);
                    rowIndex++;
                    // These are the same filter rules as in ApplyPngPredictor. A filter type
                    // outside 0 to 4 has no case here, so current is written again unchanged.
                    switch (filterType)
                    {
                        case 0:
                            Buffer.BlockCopy(row, 0, current, 0, rowLength);
                            Buffer.BlockCopy(current, 0, previous, 0, rowLength);
                            break;

                        case 1:
                            for (int j = 0; j < bytesPerPixel; j++)
                            {
                                current[j] = row[j];
                            }
                            for (int j = bytesPerPixel; j < rowLength; j++)
                            {
                                current[j] = (byte) (row[j] + current[j - bytesPerPixel]);
                            }
                            Array.Copy(current, previous, rowLength);
                            break;

                        case 2:
                            for (int j = 0; j < rowLength; j++)
                            {
                                current[j] = (byte) (row[j] + previous[j]);
                            }
                            Array.Copy(current, previous, rowLength);
                            break;

                        case 3:
                            for (int j = 0; j < bytesPerPixel; j++)
                            {
                                current[j] = (byte) (row[j] + (previous[j]/2));
                            }
                            for (int j = bytesPerPixel; j < rowLength; j++)
                            {
                                current[j] = (byte) (row[j] + ((current[j - bytesPerPixel] + previous[j])/2));
                            }
                            Array.Copy(current, previous, rowLength);
                            break;

                        case 4:
                            for (int j = 0; j < bytesPerPixel; j++)
                            {
                                current[j] = (byte) (row[j] + PaethPredictor(0, previous[j], 0));
                            }
                            for (int j = bytesPerPixel; j < rowLength; j++)
                            {
                                current[j] = (byte)
                                    (row[j] +
                                     PaethPredictor(current[j - bytesPerPixel], previous[j], previous[j - bytesPerPixel]));
                            }
                            Array.Copy(current, previous, rowLength);
                            break;
                    }
                    stream.Write(current, 0, rowLength);
                }
            }

            // In the second phase, pixels are read back in pass order and placed one by one.
            // output is sized to the full image first, so positions can be written in any order.
            stream.Position = 0L;
            output.SetLength((width * height)*bytesPerPixel);
            byte[] pixel = new byte[bytesPerPixel];
            int x = 0;
            int y = 0;
            for (int pass = 0; pass < 7; pass++)
            {
                for (int passRow = 0; passRow < passHeights[pass]; passRow++)
                {
                    for (int passColumn = 0; passColumn < passWidths[pass]; passColumn++)
                    {
                        stream.Read(pixel, 0, pixel.Length);
                        switch (pass)
                        {
                            case 0:
                                x = 8*passColumn;
                                y = 8*passRow;
                                break;

                            case 1:
                                x = (8*passColumn) + 4;
                                y = 8*passRow;
                                break;

                            case 2:
                                x = 4*passColumn;
                                y = (8*passRow) + 4;
                                break;

                            case 3:
                                x = (4*passColumn) + 2;
                                y = 4*passRow;
                                break;

                            case 4:
                                x = 2*passColumn;
                                y = (4*passRow) + 2;
                                break;

                            case 5:
                                x = (2*passColumn) + 1;
                                y = 2*passRow;
                                break;

                            case 6:
                                x = passColumn;
                                y = (2*passRow) + 1;
                                break;
                        }
                        // For example, with width 10 and 3 bytes per pixel, pass 1's pixel at
                        // column 0, row 1 lands at x 4, y 8, which is byte offset (8*10 + 4)*3 =
                        // 252.
                        output.Position = ((y*width) + x)*bytesPerPixel;
                        output.Write(pixel, 0, pixel.Length);
                    }
                }
            }
            return output;
        }

        /// <summary>
        /// Forms the estimate left + above - upperLeft and returns the neighbour closest to it,
        /// preferring left and then above on ties. distanceLeft = |above - upperLeft| equals
        /// |estimate - left|, and the other two distances work the same way. With left 10, above 20
        /// and upperLeft 15, the estimate is 15 and the distances are 5, 5 and 0, so 15 is
        /// returned.
        /// </summary>
        private static int PaethPredictor(int left, int above, int upperLeft)
        {
            int deltaAbove = above - upperLeft;
            int deltaLeft = left - upperLeft;
            int deltaSum = deltaAbove + deltaLeft;
            int distanceLeft = (deltaAbove < 0) ? -deltaAbove : deltaAbove;
            int distanceAbove = (deltaLeft < 0) ? -deltaLeft : deltaLeft;
            int distanceUpperLeft = (deltaSum < 0) ? -deltaSum : deltaSum;
            if ((distanceLeft <= distanceAbove) && (distanceLeft <= distanceUpperLeft))
            {
                return left;
            }
            if (distanceAbove <= distanceUpperLeft)
            {
                return above;
            }
            return upperLeft;
        }
    }
}
