/*
 * Writes a show-text operator whose operand is an array mixing numbers and strings, emitted
 * between square brackets before the base output. A null array suppresses all output, including
 * the base call.
 */
using System;
using System.IO;

using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfShowText2Operator : PdfContentStreamOperator
	{
		private PdfCosArray textItems;

		public PdfShowText2Operator()
			: base(PdfContentStreamOperatorType.ShowText2)
		{
		}

		public PdfShowText2Operator(PdfCosArray text)
			: base(PdfContentStreamOperatorType.ShowText2)
		{
			textItems = text;
		}

		public PdfCosArray Text
		{
			get { return textItems; }
			set { textItems = value; }
		}

		internal override void WriteTo(Stream stream)
		{
			if (textItems != null)
			{
				stream.WriteByte((byte)'[');
				for (int i = 0; i < textItems.Length; i++)
				{
					// Only numbers and strings are written; items of any other type are silently
					// skipped. A string is written from its raw bytes when it has them, otherwise
					// from its text encoded by PdfStringHelper.
					if (textItems[i].Type == PdfCosObjectType.Number)
					{
						PdfSyntaxWriter.WriteReals(stream, new double[] {((PdfCosNumber) textItems[i]).Value});
					}
					else if (textItems[i].Type == PdfCosObjectType.String)
					{
						var cosString = ((PdfCosString) textItems[i]);
						byte[] stringData = cosString.BinaryValue != null ? cosString.BinaryValue : PdfStringHelper.EncodeTextString(cosString.Value);
						cosString.WriteStringObject(stream, stringData);
					}
				}
				stream.WriteByte((byte)']');
				base.WriteTo(stream);
			}
		}
	}
}
