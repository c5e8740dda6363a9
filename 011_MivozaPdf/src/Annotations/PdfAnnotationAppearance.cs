using System.Linq;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Annotations
{
	/// <summary>
	/// Represents annotation appearance external object.
	/// </summary>
	public class PdfAnnotationAppearance : Mivoza.Pdf.Graphics.PdfFormXObject
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="PdfAnnotationAppearance" /> class.
		/// </summary>
		/// <param name="width">The width.</param>
		/// <param name="height">The height.</param>
		public PdfAnnotationAppearance(double width, double height)
			:
			base( width, height )
		{
		}

		/// <summary>
		/// Minimal initializer, used when reading appearance state from document.
		/// </summary>
		/// <param name="cosAppearanceStream">Cos appearance stream.</param>
		internal PdfAnnotationAppearance(PdfCosStream cosAppearanceStream)
			:
			base( cosAppearanceStream )
		{
		}

		/// <summary>
		/// Gets or sets the rotation angle, in degrees, by which the appearance is oriented.
		/// </summary>
		internal virtual int FormatClient
		{
			// The getter always reports 0, whatever angle was last set.
			get
			{
				return 0;
			}
			set
			{
				//Get bounding box.
				double[] bbox = ( ( ContentStreamContainer[ PdfNames.BBox ] as PdfCosArray ).ReadArrayData() );

				//Compose cois.
				double[] matrix = null;
				// Each matrix rotates the box and shifts it so its lower-left corner lands at the
				// origin. With BBox [0 0 100 50] and 90 degrees, the matrix is [0 1 -1 0 50 0].
				switch( value )
				{
					// The zero angle only translates. With BBox [10 20 110 70] this gives e = -10
					// and f = -20.
					case 0:
						{
							matrix = new double[ 6 ] { 1.0d, 0.0d, 0.0d, 1.0d, -bbox[ 0 ], -bbox[ 1 ] };
							break;
						}

					case 90:
					case -270:
						{
							matrix = new double[ 6 ] { 0.0d, 1.0d, -1.0d, 0.0d, bbox[ 3 ], -bbox[ 0 ] };
							break;
						}

					case 180:
					case -180:
						{
							matrix = new double[ 6 ] { -1.0d, 0.0d, 0.0d, -1.0d, bbox[ 2 ], bbox[ 3 ] };
							break;
						}

					case 270:
					case -90:
						{
							matrix = new double[ 6 ] { 0.0d, -1.0d, 1.0d, 0.0d, -bbox[ 1 ], bbox[ 2 ] };
							break;
						}
				}

				// For any angle other than 0, ±90, ±180 or ±270 the matrix stays null, and a null
				// array is stored under /Matrix.
				ContentStreamContainer[ PdfNames.Matrix ] = new PdfCosArray( matrix );
			}
		}

	}

}
