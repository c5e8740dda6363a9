/*
 * Holds the component values of a set-stroke-color operator and writes them as reals before the
 * base output.
 */
using System;
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetStrokeColorOperator : PdfContentStreamOperator
	{
		private double[] components;

		public PdfSetStrokeColorOperator()
			: base(PdfContentStreamOperatorType.SetStrokeColor)
		{
		}

		public PdfSetStrokeColorOperator(double[] colorComponents)
			: base(PdfContentStreamOperatorType.SetStrokeColor)
		{
			components = colorComponents;
		}

		public double[] ColorComponents
		{
			get { return components; }
			set
			{
				// The setter refuses null, but the constructor stores its argument as given, so
				// the components can still be null when written.
				if (value == null)
				{
					throw new ArgumentNullException("ColorComponents");
				}
				components = value;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			PdfSyntaxWriter.WriteReals(stream, components);
			base.WriteTo(stream);
		}

	}
}
