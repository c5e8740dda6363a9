/*
 * Holds a rectangle as a point plus a width and a height. It writes the four values as real
 * operands in the order x, y, width, height, ahead of the base output.
 */
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfRectangleOperator : PdfContentStreamOperator
	{
		public PdfRectangleOperator() : base(PdfContentStreamOperatorType.Rectangle)
		{
		}

		public PdfRectangleOperator(double x, double y, double width, double height) : base(PdfContentStreamOperatorType.Rectangle)
		{
			this.x = x;
			this.y = y;
			this.width = width;
			this.height = height;
		}

		public double X
		{
			get
			{
				return this.x;
			}
			set
			{
				this.x = value;
			}
		}
		public double Y
		{
			get
			{
				return this.y;
			}
			set
			{
				this.y = value;
			}
		}
		public double Width
		{
			get
			{
				return this.width;
			}
			set
			{
				this.width = value;
			}
		}
		public double Height
		{
			get
			{
				return this.height;
			}
			set
			{
				this.height = value;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			// There is no sign check, so a negative width or height is written as given. With the
			// parameterless constructor all four values stay at zero.
			PdfSyntaxWriter.WriteReals(stream, new double[] { this.x, this.y, this.width, this.height });
			base.WriteTo(stream);
		}

		private double x;
		private double y;
		private double width;
		private double height;
	}
}
