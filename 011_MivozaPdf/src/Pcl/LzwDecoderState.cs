namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// State of the LZW decoder (LzwDecoder): the code table, the start values of a run and the
    /// buffer one code's sequence is spelled into.
    /// </summary>
    internal class LzwDecoderState
    {
        /// <summary>
        /// One code-table entry: last byte, first byte, length and prefix code.
        /// </summary>
        internal struct Entry
        {
            internal byte LastByte;
            internal byte FirstByte;
            internal ushort Length;
            internal int Prefix;
        }

        internal bool Finished;
        internal int EarlyChange;
        internal Entry[] Table = new Entry[4096];
        internal int StartCodeLength;
        internal int StartCode;
        internal int StartNextCode;
        internal int StartPreviousCode;
        internal byte[] Sequence = new byte[4096];
        internal int SequencePosition;
        internal int SequenceLength;
    }
}
