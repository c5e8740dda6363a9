/*
 * Exposes the TrueType font wrapper under a public type. Its stream constructors pass false as the
 * subset argument, and the size overload copies another instance, then replaces its Size.
 */
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core.Encodings;
using System.IO;

namespace Mivoza.Pdf.Graphics
{
  public class PdfAnsiTrueTypeFont : PdfTrueTypeFont
  {
    internal PdfAnsiTrueTypeFont(PdfCosDictionary dictionary, bool asImage) : base(dictionary, asImage) { }

    public PdfAnsiTrueTypeFont(Stream stream, double size, bool embed)
      : base(stream, size, embed, false)
    {
    }

    public PdfAnsiTrueTypeFont(Stream stream, int index, double size, bool embed)
      : base(stream, index, size, embed, false) { }

    public PdfAnsiTrueTypeFont(PdfAnsiTrueTypeFont font)
      : base(font)
    {
    }

    public PdfAnsiTrueTypeFont(PdfAnsiTrueTypeFont font, double size)
      : this(font)
    {
      Size = size;
    }
  }
}
