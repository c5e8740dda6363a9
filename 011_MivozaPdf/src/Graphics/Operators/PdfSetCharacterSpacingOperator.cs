/*
 * Holds one character-spacing value and writes it as a single real operand ahead of the base
 * output. Any value, including a negative one, is stored and written unchanged, unlike the clamped
 * color operators.
 */
using System.IO;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetCharacterSpacingOperator : PdfContentStreamOperator
	{
		public PdfSetCharacterSpacingOperator()
			: base(PdfContentStreamOperatorType.SetCharacterSpacing)
		{
		}

		public PdfSetCharacterSpacingOperator(double characterSpacing)
			: base(PdfContentStreamOperatorType.SetCharacterSpacing)
		{
			this.characterSpacing = characterSpacing;
		}

		public double CharacterSpacing
		{
			get
			{
				return this.characterSpacing;
			}
			set
			{
				this.characterSpacing = value;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			PdfSyntaxWriter.WriteReals(stream, new double[] { this.characterSpacing });
			base.WriteTo(stream);
		}

		private double characterSpacing;
	}
}
