using System.IO;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// LZW decoder for PDF streams. Each code-table entry stores its last byte in ExitDrive, its
    /// first byte in CleanWindow, its length in QuoteOptions and its prefix code in
    /// DisconnectEditor. A DisconnectEditor of -1 marks a single-byte root.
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
            state.FormatCondition = false;
            // The /EarlyChange value defaults to 1. It decides whether the code width grows one
            // code early.
            state.CloseDialog = dictEarlyChange != null ? dictEarlyChange.GetKeyValueAsInteger("/EarlyChange", 1) : 1;
            for (int i = 0; i < 256; i++)
            {
                state.ClearPartition[i].ExitDrive = (byte)i;
                state.ClearPartition[i].CleanWindow = (byte)i;
                state.ClearPartition[i].QuoteOptions = 1;
                state.ClearPartition[i].DisconnectEditor = -1;
            }
            for (int i = 256; i < state.ClearPartition.Length; i++)
            {
                state.ClearPartition[i].ExitDrive = 0;
                state.ClearPartition[i].CleanWindow = 0;
                state.ClearPartition[i].QuoteOptions = 0;
                state.ClearPartition[i].DisconnectEditor = -1;
            }
            // Decoding starts with 9-bit codes. Codes 256 and 257 are clear and end-of-data, so
            // 258 is the first free entry.
            state.SelectProcess = 9;
            state.DeployLine = -1;
            state.ToggleImage = 258;
            state.GenerateTemplate = -1;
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
            state.FormatCondition = false;
        }

        internal void InternalReset()
        {
            codeLength = state.SelectProcess;
            code = state.DeployLine;
            previousCode = state.GenerateTemplate;
            nextCode = state.ToggleImage;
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
                if (state.FormatCondition)
                {
                    return;
                }
                code = bitReader.ReadBits(codeLength);
                if (code == -1)
                {
                    return;
                }
                // Decoding ends once the input is exhausted and the bit reader is empty. Any code
                // just read is not written out.
                if (streamFrom.Length == streamFrom.Position && bitReader.NoMoreData)
                {
                    state.FormatCondition = true;
                    return;
                }
                if (code == 257)
                {
                    state.FormatCondition = true;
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
                    if (nextCode >= state.ClearPartition.Length)
                    {
                        return;
                    }
                    state.ClearPartition[nextCode].DisconnectEditor = previousCode;
                    state.ClearPartition[nextCode].CleanWindow = state.ClearPartition[previousCode].CleanWindow;
                    state.ClearPartition[nextCode].QuoteOptions = (ushort)(state.ClearPartition[previousCode].QuoteOptions + 1);
                    if (code < nextCode)
                    {
                        state.ClearPartition[nextCode].ExitDrive = state.ClearPartition[code].CleanWindow;
                    }
                    else
                    {
                        if (code == nextCode)
                        {
                            // When the code is the entry being built, its last byte equals its own
                            // first byte, which is the previous sequence's first byte.
                            state.ClearPartition[nextCode].ExitDrive = state.ClearPartition[nextCode].CleanWindow;
                        }
                    }
                    nextCode++;
                    // With EarlyChange 1 at 9 bits the limit is 512-1-1=510. Reaching 511 switches
                    // to 10 bits. With 0 the switch happens at 512. Width is capped at 12 bits.
                    if (nextCode > ((1 << codeLength) - state.CloseDialog - 1))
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
                    sequenceLength = state.ClearPartition[code].QuoteOptions;
                    state.ViewDirectory = 0;
                    state.TestPciture = sequenceLength;
                    int i = state.TestPciture;
                    // The prefix chain runs from the last byte back to the first, so the buffer is
                    // filled from the end.
                    do
                    {
                        state.DisableView[--i] = state.ClearPartition[code].ExitDrive;
                        code = state.ClearPartition[code].DisconnectEditor;
                        if (code < 0)
                            break;
                    }
                    while (i > 0);
                }
                else
                {
                    state.DisableView[0] = (byte)code;
                    state.ViewDirectory = 0;
                    state.TestPciture = 1;
                }
                while (state.ViewDirectory < state.TestPciture)
                {
                    streamTo.WriteByte(state.DisableView[state.ViewDirectory++]);
                }
            }
        }
    }
}
