/*
 * Holds the text rendering mode as an integer and writes it with WriteIntegers before the base
 * output.
 */
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetTextRenderingOperator : PdfContentStreamOperator
	{
		private int renderingMode;

		public PdfSetTextRenderingOperator()
			: base(PdfContentStreamOperatorType.SetTextRendering)
		{
		}

		public PdfSetTextRenderingOperator(int textRendering)
			: base(PdfContentStreamOperatorType.SetTextRendering)
		{
			renderingMode = textRendering;
		}

		public int TextRendering
		{
			get { return renderingMode; }
			set
			{
				// Clamps to 0..7, so 9 becomes 7 and -1 becomes 0. The constructor bypasses this
				// and stores its argument unclamped.
				renderingMode = value < 0 ? 0 : (value > 7 ? 7 : value);
			}
		}

		internal override void WriteTo(Stream stream)
		{
			PdfSyntaxWriter.WriteIntegers(stream, new long[] {renderingMode});
			base.WriteTo(stream);
		}

	}
}
