/*
 * Parse state built on a COS dictionary, which goes unchanged to the ContentParseState base. It
 * adds two independent flags, GenerateTemplate and ToggleImage, that both start false; this class
 * only stores them and never reads them.
 */
namespace Mivoza.Pdf.Pcl
{
    internal class PcitureList : ContentParseState
    {
        private bool logToken;
        private bool keywordsCount;

        internal PcitureList(Mivoza.Pdf.Core.Cos.PdfCosDictionary logID)
            : base(logID)
        {

        }

        internal bool GenerateTemplate
        {
            get
            {
                return this.logToken;
            }

            set
            {
                this.logToken = value;
            }
        }

        internal bool ToggleImage
        {
            get
            {
                return this.keywordsCount;
            }

            set
            {
                this.keywordsCount = value;
            }
        }
    }
}
