/*
 * Refers to an image XObject by resource name and writes that name as the operand. It also exposes
 * an image decoded from a stream supplied only through the internal constructor. Decoding waits
 * until Image is first read, and the result is kept for later reads.
 */
using System;
using System.IO;

using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Content;
using Mivoza.Pdf.Imaging;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfDisplayImageXObjectOperator : PdfContentStreamOperator
	{
		public PdfDisplayImageXObjectOperator():base(PdfContentStreamOperatorType.DisplayXObject)
		{
		}

		public PdfDisplayImageXObjectOperator(PdfCosName imageID) : this(imageID, null)
		{
		}

		internal PdfDisplayImageXObjectOperator(PdfCosName imageID, PdfCosStream imageStream) : base(PdfContentStreamOperatorType.DisplayXObject)
		{
			this.imageID = imageID;
			this.imageStream = imageStream;
		}

		public PdfCosName ImageID
		{
			get
			{
				return this.imageID;
			}
			set
			{
				if (value == null)
				{
					throw new ArgumentNullException("ImageID");
				}

				this.imageID = value;
			}
		}
		
		public PdfVisualImage Image
		{
			get
			{
				if (this.image == null)
				{
					// The public constructors leave imageStream null, so only operators built
					// through the internal constructor have a stream to decode here.
					this.image = PdfImageDecoder.ShowTemplate(this.imageStream, false);
				}

				return this.image;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			if (this.imageID != null)
			{
				PdfSyntaxWriter.WriteText(stream, this.imageID.Value);
				stream.WriteByte((byte)' ');
			}
			else
			{
				// A null name returns before the base call, so this operator writes no output.
				return;
			}

			base.WriteTo(stream);
		}

		private PdfCosStream imageStream;
		private PdfCosName imageID;
		private PdfVisualImage image;
	}
}
