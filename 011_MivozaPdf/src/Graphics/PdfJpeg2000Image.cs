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
			this.ImageObject.InternalStream = new PdfBlockStream();
			// The whole input is copied in 64 KB chunks until Read returns 0. Because the stream
			// is not rewound, copying starts from its current position.
			int length = stream.Read(buffer, 0, buffer.Length);
			int width, height;
			if (ReadSize(buffer, length, out width, out height))
			{
				this.Width = width;
				this.Height = height;
			}
			while (length > 0)
			{
				this.ImageObject.InternalStream.Write(buffer, 0, length);
				length = stream.Read(buffer, 0, buffer.Length);
			}
			this.ImageObject[PdfNames.Filter] = PdfNames.JPXDecode;

            // A GUID in N format (32 hex digits) gives each image a unique name.
            var r = Guid.NewGuid().ToString("N").ToUpper();
            this.ImageObject[PdfNames.Name] = new PdfCosName("/Image_" + r);
		}

		private static bool ReadSize(byte[] b, int n, out int width, out int height)
		{
			width = height = 0;
			// Raw codestream: SOC marker followed by the SIZ marker segment.
			if (n >= 24 && b[0] == 0xFF && b[1] == 0x4F && b[2] == 0xFF && b[3] == 0x51)
			{
				width = ReadBigEndian(b, 8) - ReadBigEndian(b, 16);
				height = ReadBigEndian(b, 12) - ReadBigEndian(b, 20);
				return width > 0 && height > 0;
			}
			// JP2 file: image header box holds height then width.
			for (int i = 0; i + 12 <= n; i++)
			{
				if (b[i] == 0x69 && b[i + 1] == 0x68 && b[i + 2] == 0x64 && b[i + 3] == 0x72)
				{
					height = ReadBigEndian(b, i + 4);
					width = ReadBigEndian(b, i + 8);
					return width > 0 && height > 0;
				}
			}
			return false;
		}

		private static int ReadBigEndian(byte[] b, int i)
		{
			return (b[i] << 24) | (b[i + 1] << 16) | (b[i + 2] << 8) | b[i + 3];
		}

		/// <summary>
		/// Gets width of the image in pixels.
		/// </summary>
		public override int Width
		{
			get
			{
				return this.ImageObject.GetKeyValueAsInteger("/Width", 0);
			}
			set
			{
				if (value <= 0)
					throw new ArgumentOutOfRangeException("Width", "Width cannot be less than or equal to zero.");
				this.ImageObject[PdfNames.Width] = new PdfCosNumber((double)value);
			}
		}

		/// <summary>
		/// Gets height of the image in pixels.
		/// </summary>
		public override int Height
		{
			get
			{
				return this.ImageObject.GetKeyValueAsInteger("/Height", 0);
			}
			set
			{
				if (value <= 0)
					throw new ArgumentOutOfRangeException("Height", "Height cannot be less than or equal to zero.");
				this.ImageObject[PdfNames.Height] = new PdfCosNumber((double)value);
			}
		}
	}
}
