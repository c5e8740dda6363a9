/*
 * Holds the single string operand of a show-text operator and writes it before the base output.
 * With no string set, nothing is written.
 */
using System.IO;

using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfShowText3Operator : PdfContentStreamOperator
	{
		private PdfCosString textString;

		public PdfShowText3Operator()
			: base(PdfContentStreamOperatorType.ShowText3)
		{
		}

		public PdfShowText3Operator(PdfCosString text)
			: base(PdfContentStreamOperatorType.ShowText3)
		{
			textString = text;
		}

		public PdfCosString Text
		{
			get { return textString; }
			set { textString = value; }
		}

		internal override void WriteTo(Stream stream)
		{
			if (textString != null)
			{
				// Raw bytes take precedence; the text value is encoded only when no bytes are set.
				byte[] stringData = textString.BinaryValue != null ? textString.BinaryValue : PdfStringHelper.EncodeTextString(textString.Value);
				textString.WriteStringObject(stream, stringData);
				base.WriteTo(stream);
			}
		}
	}
}
