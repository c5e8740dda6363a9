/*
 * Represents the set-rendering-intent operator, which holds the intent as a name and writes it
 * ahead of the base output.
 */
using System;
using System.IO;

using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetRenderingIntentOperator : PdfContentStreamOperator
	{
		private PdfCosName intentName;

		public PdfSetRenderingIntentOperator()
			: base(PdfContentStreamOperatorType.SetRenderingIntent)
		{
		}

		public PdfSetRenderingIntentOperator(PdfCosName renderingIntent)
			: base(PdfContentStreamOperatorType.SetRenderingIntent)
		{
			intentName = renderingIntent;
		}

		public PdfCosName RenderingIntent
		{
			get { return intentName; }
			set
			{
				if (value == null)
				{
					throw new ArgumentNullException("RenderingIntent");
				}
				intentName = value;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			// With no intent set, the base call is skipped too, so the operator writes nothing at
			// all rather than being written without its operand.
			if (intentName != null)
			{
				PdfSyntaxWriter.WriteText(stream, intentName.Value);
				stream.WriteByte((byte)' ');
				base.WriteTo(stream);
			}
		}
	}
}
