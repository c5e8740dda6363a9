/*
 * Writes the name of a graphics state resource as the single operand ahead of the base output. The
 * setter rejects null, but the constructors can leave the name unset.
 */
using System;
using System.IO;

using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetGraphicsStateOperator : PdfContentStreamOperator
	{
		public PdfSetGraphicsStateOperator()
			: base(PdfContentStreamOperatorType.SetGraphicsState)
		{
		}

		public PdfSetGraphicsStateOperator(PdfCosName graphicsStateID)
			: base(PdfContentStreamOperatorType.SetGraphicsState)
		{
			this.graphicsStateID = graphicsStateID;
		}

		public PdfCosName GraphicsStateID
		{
			get
			{
				return this.graphicsStateID;
			}
			set
			{
				if (value == null)
				{
					throw new ArgumentNullException("GraphicsStateID");
				}

				this.graphicsStateID = value;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			if (this.graphicsStateID != null)
			{
				PdfSyntaxWriter.WriteText(stream, this.graphicsStateID.Value);
				stream.WriteByte((byte)' ');
			}
			else
			{
				// A null name ends the method before the base call, so the operator produces no
				// output at all.
				return;
			}

			base.WriteTo(stream);
		}

		private PdfCosName graphicsStateID;
	}
}
