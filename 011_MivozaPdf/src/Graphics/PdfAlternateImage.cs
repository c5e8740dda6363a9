namespace Mivoza.Pdf.Graphics
{
	using System;
	using Mivoza.Pdf.Core;
	using Mivoza.Pdf.Core.Cos;

	/// <summary>
	/// Specifies an alternate image.
	/// </summary>
	public class PdfAlternateImage
	{
		private PdfCosDictionary alternate;
		private PdfImage image;

		/// <summary>
		/// Constructs new alternate image.
		/// </summary>
		public PdfAlternateImage(PdfImage image)
		{
			this.alternate = new PdfCosDictionary();
			// The setter is used here so the null check runs and the dictionary's Image entry is
			// filled in from the very start.
			this.Image = image;
		}

		/// <summary>
		/// Returns the COS dictionary representation of this object.
		/// </summary>
		internal PdfCosDictionary CosDictionary
		{
			get { return this.alternate; }
		}

		/// <summary>
		/// Gets or sets alternate image.
		/// </summary>
		public PdfImage Image
		{
			get
			{
				return this.image;
			}
			set
			{
				if (value == null)
					throw new ArgumentNullException("Image");

				this.image = value;
				// The entry points at the image's current stream object. If the image later
				// replaces that stream, the entry is not updated.
				this.alternate[PdfNames.Image] = this.image.ImageObject;
			}
		}

		/// <summary>
		/// Gets or sets whether this alternate image used as default.
		/// </summary>
		public bool DefaultForPrinting
		{
			get
			{
				// If no DefaultForPrinting entry has been written, false is returned.
				return this.alternate.GetKeyValueAsBool("/DefaultForPrinting", false);
			}
			set
			{
				this.alternate[PdfNames.DefaultForPrinting] = new PdfCosBoolean(value);
			}
		}
	}
}
