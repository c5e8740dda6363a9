/*
 * Writes a stroke color given as numeric components, a pattern name, or both, in that order,
 * before the base output.
 */
using System.IO;

using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetStrokeColorNOperator : PdfContentStreamOperator
	{
		private double[] components;
		private PdfCosName patternName;

		public PdfSetStrokeColorNOperator()
			: base(PdfContentStreamOperatorType.SetStrokeColorN)
		{
		}

		public PdfSetStrokeColorNOperator(double[] colorComponents, PdfCosName patternID)
			: base(PdfContentStreamOperatorType.SetStrokeColorN)
		{
			components = colorComponents;
			patternName = patternID;
		}

		public double[] ColorComponents
		{
			get { return components; }
			set { components = value; }
		}

		public PdfCosName PatternID
		{
			get { return patternName; }
			set { patternName = value; }
		}

		/// <summary>
		/// Either part may be null and is then left out. For example, {0.2, 0.4} with a pattern
		/// name writes two reals, then the name and a space; with both null, only the base output
		/// is written.
		/// </summary>
		internal override void WriteTo(Stream stream)
		{
			if (components != null)
			{
				PdfSyntaxWriter.WriteReals(stream, components);
			}
			if (patternName != null)
			{
				PdfSyntaxWriter.WriteText(stream, patternName.Value);
				stream.WriteByte((byte)' ');
			}
			base.WriteTo(stream);
		}

	}
}
