namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Plain holder of four values; it writes nothing into any dictionary, so its settings reach a
    /// document only through code that copies them out.
    /// </summary>
    internal class TiffField
    {
        private TiffFieldTag logID;

        private TiffFieldType childWindow;

        private uint optionsMap;

        private int fontInitialized;

        internal TiffField()
        {
        }

        internal TiffFieldTag DisconnectEditor
        {
            get { return logID; }
            set { logID = value; }
        }

        internal TiffFieldType QuoteOptions
        {
            get { return childWindow; }
            set { childWindow = value; }
        }

        internal uint ExitDrive
        {
            get { return optionsMap; }
            set { optionsMap = value; }
        }

        internal int CleanWindow
        {
            get { return fontInitialized; }
            set { fontInitialized = value; }
        }
    }
}
