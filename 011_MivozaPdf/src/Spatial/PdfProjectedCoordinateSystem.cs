using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Spatial
{
	/// <summary>
	/// Represents the projected coordinate systems.
	/// </summary>
	public class PdfProjectedCoordinateSystem : PdfCoordinateSystem
	{
		/// <summary>
		/// Initializes a new instance of PdfProjectedCoordinateSystem object.
		/// </summary>
		public PdfProjectedCoordinateSystem()
			: base()
		{
			// New instances are typed PROJCS, while the internal constructor keeps whatever type
			// the existing dictionary has.
			this.cosCoodinateSystem[PdfNames.Type] = PdfNames.PROJCS;
		}

		internal PdfProjectedCoordinateSystem(PdfCosDictionary ps)
		{
			this.cosCoodinateSystem = ps;
		}
	}
}
