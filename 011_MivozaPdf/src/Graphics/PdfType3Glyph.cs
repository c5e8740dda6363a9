using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
	/// <summary>
	/// Represents type 3 font glyph.
	/// </summary>
	public class PdfType3Glyph : PdfContentStreamContainer
	{
        private byte charCode;
        private PdfGraphics graphics;
        private PdfSize glyphSize;
		#region Constructors

		/// <summary>
		/// Creates object with specified parameters.
		/// </summary>
		/// <param name="code">Glyph character code.</param>
		public PdfType3Glyph(byte code) : this(code, null) { }

		/// <summary>
		/// Creates object with specified parameters.
		/// </summary>
		/// <param name="code">Glyph character code.</param>
		/// <param name="size">Glyph size.</param>
		public PdfType3Glyph(byte code, PdfSize size) : this(code, size, null) { }

		/// <summary>
		/// Creates object with specified parameters.
		/// </summary>
		/// <param name="code">Glyph character code.</param>
		/// <param name="size">Glyph size.</param>
		/// <param name="bbox">Glyph rectangle.</param>
		public PdfType3Glyph(byte code, PdfSize size, PdfStandardRectangle bbox) : this(code, size, bbox, false) { }

		/// <summary>
		/// Creates object with specified parameters.
		/// </summary>
		/// <param name="code">Glyph character code.</param>
		/// <param name="size">Glyph size.</param>
		/// <param name="bbox">Glyph rectangle.</param>
		/// <param name="coloredGlyph">If set to true, does not override glyph color.</param>
		public PdfType3Glyph(byte code, PdfSize size, PdfStandardRectangle bbox, bool coloredGlyph) : base(new PdfCosStream())
		{
			charCode = code;

			if (size == null)
			{
				size = new PdfSize(0, 0);
			}
			glyphSize = size;

			if (bbox == null) bbox = new PdfStandardRectangle();

			graphics = new PdfGraphics(this);

			graphics.ContentStream = contentStreamContainer as PdfCosStream;

			graphics.ContentStream.InternalStream = new PdfBlockStream();

			if (coloredGlyph)
			{
				PdfSyntaxWriter.WriteReals(graphics.ContentStream.InternalStream,
					new double[] { size.Width });

				PdfSyntaxWriter.WriteText(graphics.ContentStream.InternalStream, " 0 d0\n");
			}
			else
			{
				PdfSyntaxWriter.WriteReals(graphics.ContentStream.InternalStream,
					new double[] { size.Width, 0, bbox.LLX, bbox.LLY, bbox.URX, bbox.URY });

				PdfSyntaxWriter.WriteText(graphics.ContentStream.InternalStream, " d1\n");
			}

			ContentStreamBuilder.RotateToPage(graphics.ContentStream.InternalStream, 0, 0, size.Width, size.Height, 0);
		}

		#endregion Constructors

		#region Properties

		/// <summary>
		/// Gets glyph char code.
		/// </summary>
		internal byte CharCode
		{
			get { return charCode; }
		}

		/// <summary>
		/// Gets glyph PdfGraphics object.
		/// </summary>
		public PdfGraphics Graphics
		{
			get { return graphics; }
		}

		/// <summary>
		/// Gets glyph size.
		/// </summary>
		public PdfSize Size
		{
			get { return glyphSize; }
		}

		#endregion Properties
	}
}
