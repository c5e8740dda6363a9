namespace Mivoza.Pdf.Graphics
{
	using System;
	using Mivoza.Pdf.Core;
	using Mivoza.Pdf.Core.Cos;
	using Mivoza.Pdf.Pcl;
	using Mivoza.Pdf.Spatial;

	/// <summary>
	/// Represents the base image object.
	/// </summary>
	public class PdfImage
	{
		private PdfCosStream imageObject;
		private ImageOrientation orientation;

		protected PdfColorSpace colorSpace;
		private PdfImageMask mask;
		private PdfAlternateImageCollection alternates;
		private PdfMeasure measure;
		private PdfPointData pointData;

		/// <summary>
		/// Constructs new image base.
		/// </summary>
		internal PdfImage()
		{
			this.imageObject = new PdfCosStream();
			this.imageObject[PdfNames.Subtype] = PdfNames.Image;
			// New images start with this format, which is one of the four formats for which width
			// and height are not swapped.
			this.orientation = ImageOrientation.logID;
        }

		/// <summary>
		/// Gets or sets the image object (COS stream).
		/// </summary>
		internal PdfCosStream ImageObject
		{
			get { return this.imageObject; }
			set { this.imageObject = value; }
		}

		/// <summary>
		/// Gets or sets image orientation.
		/// </summary>
		internal ImageOrientation Orientation
		{
			get { return this.orientation; }
			set { this.orientation = value; }
		}

		/// <summary>
		/// Gets the image width taking the image orientation into account.
		/// </summary>
		internal int OrientedWidth
		{
			// For the four listed formats the stored width is used as it is. For any other format
			// the stored height is reported instead, so a 100x200 stream reads as 200 wide.
			get { return (this.orientation == ImageOrientation.logID || this.orientation == ImageOrientation.childWindow || this.orientation == ImageOrientation.fontInitialized || this.orientation == ImageOrientation.optionsMap) ? this.Width : this.Height; }
		}

        /// <summary>
        /// Gets the image height taking the image orientation into account.
        /// </summary>
        internal int OrientedHeight
        {
            // This mirrors the width property: the four listed formats give the stored height, and
            // other formats give the stored width.
            get { return (this.orientation == ImageOrientation.logID || this.orientation == ImageOrientation.childWindow || this.orientation == ImageOrientation.fontInitialized || this.orientation == ImageOrientation.optionsMap) ? this.Height : this.Width; }
        }

		/// <summary>
		/// Gets the image stream dictionary.
		/// </summary>
		public PdfCosDictionary CosDictionary
		{
			get { return this.imageObject; }
		}

		/// <summary>
		/// Gets width of the image in pixels.
		/// </summary>
		public virtual int Width
		{
			get { return this.imageObject.GetKeyValueAsInteger("/Width", 0); }
			// In the base class the setter ignores the value, so width and height can only change
			// in subclasses that override them.
			set { }
		}

		/// <summary>
		/// Gets height of the image in pixels.
		/// </summary>
		public virtual int Height
		{
			get { return this.imageObject.GetKeyValueAsInteger("/Height", 0); }
			set { }
		}

		/// <summary>
		/// Gets or sets whether image will be interpolated when rendered or printed.
		/// </summary>
		public bool Interpolate
		{
			get
			{
				return this.imageObject.GetKeyValueAsBool("/Interpolate", false);
			}
			set
			{
				this.imageObject[PdfNames.Interpolate] = new PdfCosBoolean(value);
			}
		}

		/// <summary>
		/// Gets or sets the image color space.
		/// </summary>
		public PdfColorSpace ColorSpace
		{
			get { return this.colorSpace; }
			set
			{
				this.colorSpace = value;
				// Setting null removes the ColorSpace entry from the stream, so the field and the
				// entry always match.
				this.ImageObject[PdfNames.ColorSpace] = (this.colorSpace != null) ? this.colorSpace.CosColorSpace : null;
			}
		}

		/// <summary>
        /// Gets or sets the image bits per component.
		/// </summary>
		public int BitsPerComponent
		{
			get { return this.ImageObject.GetKeyValueAsInteger("/BitsPerComponent", 0); }
			set
			{
				// Only the depths 1, 2, 4, 8 and 16 are allowed. Anything else throws before the
				// stream is changed.
				if (value != 1 && value != 2 && value != 4 && value != 8 && value != 16)
					throw new ArgumentOutOfRangeException("BitsPerComponent", "BitsPerComponent must be 1, 2, 4, 8 or 16.");
				this.ImageObject[PdfNames.BitsPerComponent] = new PdfCosNumber((double)value);
			}
		}

		/// <summary>
		/// Gets or sets mask object of the image.
		/// </summary>
		public PdfImageMask Mask
		{
			get { return this.mask; }
			set
			{
				// Both entries are cleared first, so switching between kinds of mask never leaves
				// a stale Mask or SMask entry behind.
				this.imageObject[PdfNames.Mask] = null;
				this.imageObject[PdfNames.SMask] = null;

				this.mask = value;
				if (this.mask == null)
					return;

				PdfCosObject mo = this.mask.CreateMaskObject(); // create mask object
				if (mo == null) // if mask object is null then do not use it
					return;

				// The soft mask check must come first, because a soft mask is also a stencil mask
				// and would otherwise be written under Mask.
				PdfSoftMask sm = this.mask as PdfSoftMask;
				if (sm != null)
				{
					this.imageObject[PdfNames.SMask] = mo;
					return;
				}

				PdfCosStream maskStreamObject = mo as PdfCosStream;
				if (maskStreamObject != null)
				{
					// A stream mask is forced to be a stencil mask. This changes the mask stream
					// itself, which may be the source image's stream, and removes its color space
					// from it.
					maskStreamObject[PdfNames.ImageMask] = new PdfCosBoolean(true);
					maskStreamObject[PdfNames.ColorSpace] = null; // image mask cannot have color space object
				}
				// A color mask arrives here as an array, and it is stored without changes.
				this.imageObject[PdfNames.Mask] = mo;
			}
		}

		/// <summary>
		/// Gets or sets alternates to this image.
		/// </summary>
		public PdfAlternateImageCollection AlternateImages
		{
			get { return this.alternates; }
			set 
			{ 
				this.alternates = value;
                // The entry shares the collection's live array, so later adds and removes show up
                // in it without setting the property again.
                if (this.alternates == null)
                    this.imageObject[PdfNames.Alternates] = null;
                else
				    this.imageObject[PdfNames.Alternates] = this.alternates.CosArray;
			}
		}

		/// <summary>
		/// Gets or sets the measure of this image.
		/// </summary>
		public PdfMeasure Measure
		{
			get { return this.measure; }
			set
			{
				this.measure = value;
				if (this.measure != null)
					this.imageObject[PdfNames.Measure] = this.measure.ListAspect;
				else
					this.imageObject[PdfNames.Measure] = null;
			}
		}

		/// <summary>
		/// Gets or sets the point data of this image.
		/// </summary>
		public PdfPointData PointData
		{
			get { return this.pointData; }
            set
            {
                this.pointData = value;
                if (this.pointData != null)
                {
                    // The stream holds the point data's own array, so later changes to the point
                    // data show up in it.
                    this.imageObject[PdfNames.PtData] = this.pointData.CosDictionary;
                }
                else
                    this.imageObject[PdfNames.PtData] = null;
            }
		}
	}
}
