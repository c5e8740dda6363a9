using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Destinations {
	/// <summary>
	/// Base of the destinations a link, action or outline item jumps to. An explicit destination
	/// is the array [page /Mode parameters...]; a new one starts as [null /XYZ 0 0 0].
	/// </summary>
	public abstract class PdfDestination {
		internal PdfDestinationType type;
		private PdfCosArray destinationArray;

		protected PdfDestination() {
			this.destinationArray = new PdfCosArray();
			this.destinationArray.Add(new PdfCosNull());
			this.destinationArray.Add(new PdfCosName("/XYZ"));
			this.destinationArray.Add(new PdfCosNumber(0.0));
			this.destinationArray.Add(new PdfCosNumber(0.0));
			this.destinationArray.Add(new PdfCosNumber(0.0));
		}

		public PdfDestinationType Type {
			get {
				return this.type;
			}
		}

		internal PdfCosArray DestinationArray {
			get {
				return this.destinationArray;
			}
			set {
				this.destinationArray = value;
			}
		}

		/// <summary>
		/// The value written under /Dest: the array, or the name of a named destination.
		/// </summary>
		internal virtual PdfCosObject CosDestination {
			get {
				return this.destinationArray;
			}
		}
	}
}
