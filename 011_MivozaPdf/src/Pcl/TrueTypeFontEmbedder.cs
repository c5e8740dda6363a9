namespace Mivoza.Pdf.Pcl
{
    using Mivoza.Pdf.Core;
    using Mivoza.Pdf.Core.Cos;

    /// <summary>
    /// Builds what is embedded for a TrueType font when the document is saved: the font program,
    /// the ToUnicode CMap of the characters shown, and no CIDSet. The program is the whole font
    /// (every glyph is kept), so the subset tag is dropped from the font name.
    /// </summary>
    internal class TrueTypeFontEmbedder
    {
        private readonly TrueTypeFont font;

        internal TrueTypeFontEmbedder(TrueTypeFont font)
        {
            this.font = font;
        }

        /// <summary>
        /// The ToUnicode CMap stream.
        /// </summary>
        internal PdfCosStream CreateToUnicode()
        {
            return this.font.ToUnicode;
        }

        /// <summary>
        /// The font program.
        /// </summary>
        internal PdfBlockStream CreateFontProgram()
        {
            byte[] program = this.font.Program;
            PdfBlockStream data = new PdfBlockStream();
            data.Write(program, 0, program.Length);
            data.Position = 0;
            return data;
        }

        /// <summary>
        /// Whether the font name keeps its subset tag: not for a whole font program.
        /// </summary>
        internal bool KeepSubsetTag
        {
            get { return false; }
        }

        /// <summary>
        /// The CIDSet stream data; none, as every glyph is in the program.
        /// </summary>
        internal PdfBlockStream CidSetData
        {
            get { return null; }
        }
    }
}
