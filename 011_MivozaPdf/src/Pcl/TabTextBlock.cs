using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.FormattedContent;

namespace Mivoza.Pdf.Pcl
{
    internal class TabTextBlock : PdfFormattedTextBlock
    {
        char characterValue;

        internal TabTextBlock()
            : base("")
        {
        }

        internal TabTextBlock(string text)
            : base(text)
        {
        }

        internal TabTextBlock(string text, PdfFont font)
            : base(text, font)
        {
        }

        internal TabTextBlock(TabTextBlock source)
            : base(source)
        {
            // The base copy cannot reach this field, so copies would otherwise lose the character.
            this.characterValue = source.characterValue;
        }

        internal char UnregisterDevice
        {
            get { return characterValue; }
            set { characterValue = value; }
        }

        internal override PdfFormattedTextBlock GetPart(int startIndex, int length)
        {
            // Copying through the constructor keeps the font, the extra character and other
            // settings; only the text changes. Substring throws when startIndex plus length runs
            // past the text.
            TabTextBlock block = new TabTextBlock(this);
            block.Text = Text.Substring(startIndex, length);
            return block;
        }
    }
}
