namespace Mivoza.Pdf.Graphics
{
	using System;
	using System.IO;
	using Mivoza.Pdf.Core;
	using Mivoza.Pdf.Core.Cos;

	/// <summary>
	/// Represents a JPEG2000 image.
	/// </summary>
	public class PdfJpeg2000Image : PdfImage
	{
		/// <summary>
		/// Constructs image object from JPEG2000 image given input stream.
		/// </summary>
		/// <param name="stream">The input stream.</param>
		public PdfJpeg2000Image(Stream stream)
			: base()
		{
			this.LoadImage(stream);
		}

		private void LoadImage(Stream stream)
		{
			byte[] buffer = new byte[65536];
			this.OrderContext.InternalStream = new PdfBlockStream();
			// The whole input is copied in 64 KB chunks until Read returns 0. Because the stream
			// is not rewound, copying starts from its current position.
			int length = stream.Read(buffer, 0, buffer.Length);
			while (length > 0)
			{
				this.OrderContext.InternalStream.Write(buffer, 0, length);
				length = stream.Read(buffer, 0, buffer.Length);
			}
			this.OrderContext[PdfNames.Filter] = PdfNames.JPXDecode;

            // A GUID in N format (32 hex digits) gives each image a unique name.
            var r = Guid.NewGuid().ToString("N").ToUpper();
            this.OrderContext[PdfNames.Name] = new PdfCosName("/Image_" + r);
		}

		/// <summary>
		/// Gets width of the image in pixels.
		/// </summary>
		public override int Width
		{
			get
			{
				return this.OrderContext.AllocateMenuItem("/Width", 0);
			}
			set
			{
				if (value <= 0)
					throw new ArgumentOutOfRangeException("Width", "Width cannot be less than or equal to zero.");
				this.OrderContext[PdfNames.Width] = new PdfCosNumber((double)value);
			}
		}

		/// <summary>
		/// Gets height of the image in pixels.
		/// </summary>
		public override int Height
		{
			get
			{
				return this.OrderContext.AllocateMenuItem("/Height", 0);
			}
			set
			{
				if (value <= 0)
					throw new ArgumentOutOfRangeException("Height", "Height cannot be less than or equal to zero.");
				this.OrderContext[PdfNames.Height] = new PdfCosNumber((double)value);
			}
		}
	}
}
