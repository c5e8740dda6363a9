using System.ComponentModel;
using System.IO;
using Mivoza.Pdf.Core;

namespace Mivoza.Pdf.Imaging
{
	/// <summary>
	/// Base class for all image encoders.
	/// </summary>
#if !IOS && !MONOANDROID
	[EditorBrowsable(EditorBrowsableState.Never)]
#endif
	public class ImageEncoder
	{
		/// <summary>
		/// Width of image.
		/// </summary>
		protected int width;

		/// <summary>
		/// Height of image.
		/// </summary>
		protected int height;

		/// <summary>
		/// Bits per picture element of image.
		/// </summary>
		protected int bitsPerComponent;

		/// <summary>
		/// Input stream.
		/// </summary>
		protected PdfStream input;

		/// <summary>
		/// Creates instance of this class.
		/// </summary>
		/// <param name="width">Width of image.</param>
		/// <param name="height">Height of image.</param>
		/// <param name="input">Input stream.</param>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public ImageEncoder(int width, int height, PdfStream input)
		{
			this.width = width;
			this.height = height;
			this.input = input;
		}

		/// <summary>
		/// Gets or sets width of image.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public int Width
		{
			get { return width; }
			set { width = value; }
		}

		/// <summary>
		/// Gets or sets height of image.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public int Height
		{
			get { return height; }
			set { height = value; }
		}

		/// <summary>
		/// Gets or sets bits per picture element of image.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public int BitsPerComponent
		{
			get { return bitsPerComponent; }
			set { bitsPerComponent = value; }
		}

		/// <summary>
		/// Gets or sets input stream.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public PdfStream Input
		{
			get { return input; }
			set { input = value; }
		}

		/// <summary>
		/// Encodes image to specified stream.
		/// </summary>
		/// <param name="outputStream">Stream where to output encoded image.</param>
#if !IOS && !MONOANDROID
		[EditorBrowsable(EditorBrowsableState.Never)]
#endif
		public virtual void Encode(Stream outputStream)
		{
		}
	}
}
