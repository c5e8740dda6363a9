namespace Mivoza.Pdf.Graphics
{
	using System;
	using Mivoza.Pdf.Core.Cos;

	/// <summary>
	/// Represents color mask.
	/// </summary>
	public class PdfColorMask : PdfImageMask
	{
		private PdfColor startColor;
		private PdfColor endColor;

		/// <summary>
		/// Constructs default color mask with white start and end colors.
		/// </summary>
		public PdfColorMask()
		{
			// Both ends are white, so by default the range covers only the single value 255 in
			// each of the three channels.
			this.startColor = new PdfRgbColor(255, 255, 255);
			this.endColor = new PdfRgbColor(255, 255, 255);
		}

		/// <summary>
		/// Constructs color mask from given start and end colors.
		/// </summary>
		/// <param name="startColor">The start color of the mask</param>
        /// <param name="endColor">The end color of the mask</param>
        public PdfColorMask(PdfColor startColor, PdfColor endColor)
		{
			this.startColor = startColor;
			this.endColor = endColor;
		}

		/// <summary>
		/// Gets or sets the start color of the mask.
		/// </summary>
		public PdfColor StartColor
		{
			get
			{
				return this.startColor;
			}
			set
			{
				this.startColor = value;
			}
		}

		/// <summary>
		/// Gets or sets the end color of the mask.
		/// </summary>
		public PdfColor EndColor
		{
			get
			{
				return this.endColor;
			}
			set
			{
				this.endColor = value;
			}
		}

        #region methods

        /// <summary>
        /// Builds the PDF object that represent the mask (color or stencil)
        /// </summary>
        /// <returns>The PDF object that represent the mask (valid options are PdfCosStream or PdfCosArray)</returns>
        internal override PdfCosObject CreateMaskObject()
        {
            PdfCosArray result = null;
            // If either color is null no range can be built, and the null result makes the image
            // write no Mask entry.
            if (this.startColor != null && this.endColor != null)
            {
                // create range array for mask
                var s = this.startColor.Components;
                var e = this.endColor.Components;

                // convert double values [0.0,1.0] to integer values [0,255]                
                if (this.startColor.ColorSpace.Type == PdfColorSpaceType.Rgb)
                    s = new double[] { (int)(s[0] * 255.0 + 0.5), (int)(s[1] * 255.0 + 0.5), (int)(s[2] * 255.0 + 0.5) };

                // RGB ends are scaled to 0..255 and rounded half up, so 0.5 becomes (int)(128.0) =
                // 128 and 1.0 becomes 255. Ends in other color spaces keep their own values.
                if (this.endColor.ColorSpace.Type == PdfColorSpaceType.Rgb)
                    e = new double[] { (int)(e[0] * 255.0 + 0.5), (int)(e[1] * 255.0 + 0.5), (int)(e[2] * 255.0 + 0.5) };

                result = new PdfCosArray();
                // The array holds min/max pairs per component, as in [s0 e0 s1 e1 s2 e2]. If the
                // two colors have different component counts, only the shorter count is used.
                int count = Math.Min(s.Length, e.Length);
                for (int i = 0; i < count; i++)
                {
                    result.Add(new PdfCosNumber(s[i]));
                    result.Add(new PdfCosNumber(e[i]));
                }
            }
            return result;
        }

        #endregion
    }
}
