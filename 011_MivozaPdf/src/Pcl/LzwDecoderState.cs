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
            internal byte ExitDrive;
            internal byte CleanWindow;
            internal ushort QuoteOptions;
            internal int DisconnectEditor;
        }

        internal bool FormatCondition;
        internal int CloseDialog;
        internal Entry[] ClearPartition = new Entry[4096];
        internal int SelectProcess;
        internal int DeployLine;
        internal int ToggleImage;
        internal int GenerateTemplate;
        internal byte[] DisableView = new byte[4096];
        internal int ViewDirectory;
        internal int TestPciture;
    }
}
