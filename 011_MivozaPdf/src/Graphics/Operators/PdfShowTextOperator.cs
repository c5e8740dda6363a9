/*
 * Holds the string shown by the basic show-text operator. WriteTo emits the string object and then
 * the base output, or nothing when no string is set.
 */
using System.IO;

using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfShowTextOperator : PdfContentStreamOperator
	{
		private PdfCosString textString;

		public PdfShowTextOperator()
			: base(PdfContentStreamOperatorType.ShowText)
		{
		}

		public PdfShowTextOperator(PdfCosString text)
			: base(PdfContentStreamOperatorType.ShowText)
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
				// Stored bytes are written unchanged; only a string without them is encoded from
				// its text value.
				byte[] stringData = textString.BinaryValue != null ? textString.BinaryValue : PdfStringHelper.EncodeTextString(textString.Value);
				textString.WriteStringObject(stream, stringData);
				base.WriteTo(stream);
			}
		}
	}
}
