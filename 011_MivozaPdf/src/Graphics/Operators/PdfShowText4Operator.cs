/*
 * Writes a show-text operator that also sets word and character spacing: the two spacings as
 * reals, then the string, then the base output. Nothing is written while the string is null,
 * whatever the spacing values are.
 */
using System.IO;

using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfShowText4Operator : PdfContentStreamOperator
	{
		private PdfCosString textString;
		private double wordSpacingValue;
		private double characterSpacingValue;

		public PdfShowText4Operator()
			: base(PdfContentStreamOperatorType.ShowText4)
		{
		}

		public PdfShowText4Operator(PdfCosString text, double wordSpacing, double characterSpacing)
			: base(PdfContentStreamOperatorType.ShowText4)
		{
			textString = text;
			wordSpacingValue = wordSpacing;
			characterSpacingValue = characterSpacing;
		}

		public PdfCosString Text
		{
			get { return textString; }
			set { textString = value; }
		}

		public double WordSpacing
		{
			get { return wordSpacingValue; }
			set
			{
				wordSpacingValue = value;
			}
		}

		public double CharacterSpacing
		{
			get { return characterSpacingValue; }
			set
			{
				characterSpacingValue = value;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			if (textString != null)
			{
				// Word spacing comes first, matching the operand order of the PDF operator that
				// sets both spacings before showing text. For example, 2 and 0.5 are written as 2
				// then 0.5.
				PdfSyntaxWriter.WriteReals(stream, new double[] {wordSpacingValue, characterSpacingValue});
				byte[] stringData = textString.BinaryValue != null ? textString.BinaryValue : PdfStringHelper.EncodeTextString(textString.Value);
				textString.WriteStringObject(stream, stringData);
				base.WriteTo(stream);
			}
		}
	}
}
