using System.IO;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// LZW decoder for PDF streams. Each code-table entry stores its last byte in LastByte, its
    /// first byte in FirstByte, its length in Length and its prefix code in
    /// Prefix. A Prefix of -1 marks a single-byte root.
    /// </summary>
    internal class LzwDecoder
    {
        private LzwDecoderState state;
        private BitStreamReader bitReader;
        private int codeLength;
        private int code;
        private int previousCode;
        private int nextCode;
        private int sequenceLength;

        internal LzwDecoder(PdfCosDictionary dictEarlyChange)
            : this(dictEarlyChange, false)
        {
        }

        internal LzwDecoder(PdfCosDictionary dictEarlyChange, bool compress)
        {
            Initialize(dictEarlyChange, compress);
        }

        internal void Initialize(PdfCosDictionary dictEarlyChange, bool compress)
        {
            if (state == null)
            {
                state = new LzwDecoderState();
            }
            state.Finished = false;
            // The /EarlyChange value defaults to 1. It decides whether the code width grows one
            // code early.
            state.EarlyChange = dictEarlyChange != null ? dictEarlyChange.GetKeyValueAsInteger("/EarlyChange", 1) : 1;
            for (int i = 0; i < 256; i++)
            {
                state.Table[i].LastByte = (byte)i;
                state.Table[i].FirstByte = (byte)i;
                state.Table[i].Length = 1;
                state.Table[i].Prefix = -1;
            }
            for (int i = 256; i < state.Table.Length; i++)
            {
                state.Table[i].LastByte = 0;
                state.Table[i].FirstByte = 0;
                state.Table[i].Length = 0;
                state.Table[i].Prefix = -1;
            }
            // Decoding starts with 9-bit codes. Codes 256 and 257 are clear and end-of-data, so
            // 258 is the first free entry.
            state.StartCodeLength = 9;
            state.StartCode = -1;
            state.StartNextCode = 258;
            state.StartPreviousCode = -1;
            if (compress)
            {
                bitReader = new ChainedBitReader();
            }
            else
            {
                bitReader = new BitStreamReader();
            }
        }

        internal void Reset()
        {
            state.Finished = false;
        }

        internal void InternalReset()
        {
            codeLength = state.StartCodeLength;
            code = state.StartCode;
            previousCode = state.StartPreviousCode;
            nextCode = state.StartNextCode;
            sequenceLength = 0;
        }

        internal PdfBlockStream Decode(Stream streamFrom)
        {
            // Only this overload restarts the decoder. The two-stream overload keeps the code
            // width and table from the previous call.
            InternalReset();
            PdfBlockStream result = new PdfBlockStream();
            Decode(streamFrom, result);
            result.Position = 0;
            return result;
        }

        internal void Decode(Stream streamFrom, Stream streamTo)
        {
            bitReader.BuildNode(streamFrom);
            while (true)
            {
                if (state.Finished)
                {
                    return;
                }
                code = bitReader.ReadBits(codeLength);
                if (code == -1)
                {
                    return;
                }
                // Decoding ends once the input is exhausted and the bit reader is empty. The code
                // just read is still written out, as a stream may end without an end-of-data code.
                if (streamFrom.Length == streamFrom.Position && bitReader.NoMoreData)
                {
                    state.Finished = true;
                }
                if (code == 257)
                {
                    state.Finished = true;
                    return;
                }
                if (code == 256)
                {
                    codeLength = 9;
                    nextCode = 258;
                    previousCode = -1;
                    continue;
                }
                // A code past the next free entry is invalid, as is a non-literal right after a
                // clear. Decoding then stops without an error.
                if (code > nextCode || (previousCode == -1 && code > 255))
                {
                    return;
                }
                if (previousCode == -1)
                {
                    previousCode = code;
                }
                else
                {
                    if (nextCode >= state.Table.Length)
                    {
                        return;
                    }
                    state.Table[nextCode].Prefix = previousCode;
                    state.Table[nextCode].FirstByte = state.Table[previousCode].FirstByte;
                    state.Table[nextCode].Length = (ushort)(state.Table[previousCode].Length + 1);
                    if (code < nextCode)
                    {
                        state.Table[nextCode].LastByte = state.Table[code].FirstByte;
                    }
                    else
                    {
                        if (code == nextCode)
                        {
                            // When the code is the entry being built, its last byte equals its own
                            // first byte, which is the previous sequence's first byte.
                            state.Table[nextCode].LastByte = state.Table[nextCode].FirstByte;
                        }
                    }
                    nextCode++;
                    // With EarlyChange 1 at 9 bits the limit is 512-1-1=510. Reaching 511 switches
                    // to 10 bits. With 0 the switch happens at 512. Width is capped at 12 bits.
                    if (nextCode > ((1 << codeLength) - state.EarlyChange - 1))
                    {
                        codeLength++;
                        if (codeLength > 12)
                        {
                            codeLength = 12;
                        }
                    }
                    previousCode = code;
                }
                if (code > 255)
                {
                    sequenceLength = state.Table[code].Length;
                    state.SequencePosition = 0;
                    state.SequenceLength = sequenceLength;
                    int i = state.SequenceLength;
                    // The prefix chain runs from the last byte back to the first, so the buffer is
                    // filled from the end.
                    do
                    {
                        state.Sequence[--i] = state.Table[code].LastByte;
                        code = state.Table[code].Prefix;
                        if (code < 0)
                            break;
                    }
                    while (i > 0);
                }
                else
                {
                    state.Sequence[0] = (byte)code;
                    state.SequencePosition = 0;
                    state.SequenceLength = 1;
                }
                while (state.SequencePosition < state.SequenceLength)
                {
                    streamTo.WriteByte(state.Sequence[state.SequencePosition++]);
                }
            }
        }
    }
}
