/*
 * Holds the components of a fill color as an array and writes all of them as real operands before
 * the base output. The setter rejects null, but the constructors can leave the array null, and
 * WriteTo passes it on unchecked.
 */
using System;
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetFillColorOperator : PdfContentStreamOperator
	{
		public PdfSetFillColorOperator()
			: base(PdfContentStreamOperatorType.SetFillColor)
		{
		}

		public PdfSetFillColorOperator(double[] colorComponents)
			: base(PdfContentStreamOperatorType.SetFillColor)
		{
			this.colorComponents = colorComponents;
		}

		public double[] ColorComponents
		{
			get
			{
				return this.colorComponents;
			}
			set
			{
				if (value == null)
				{
					throw new ArgumentNullException("ColorComponents");
				}

				this.colorComponents = value;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			PdfSyntaxWriter.WriteReals(stream, this.colorComponents);
			base.WriteTo(stream);
		}

		private double[] colorComponents;
	}
}
