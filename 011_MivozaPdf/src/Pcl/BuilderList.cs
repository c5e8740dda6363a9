namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Plain holder of four values; it writes nothing into any dictionary, so its settings reach a
    /// document only through code that copies them out.
    /// </summary>
    internal class BuilderList
    {
        private DialogLoader logID;

        private PcitureFactory childWindow;

        private uint optionsMap;

        private int fontInitialized;

        internal BuilderList()
        {
        }

        internal DialogLoader DisconnectEditor
        {
            get { return logID; }
            set { logID = value; }
        }

        internal PcitureFactory QuoteOptions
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
