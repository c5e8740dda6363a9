using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Destinations {
	/// <summary>
	/// Destination given by name; the document's name tree maps the name to the destination it
	/// stands for.
	/// </summary>
	public class PdfNamedDestination : PdfDestination {
		private PdfCosObject name;
		private PdfDestination destination;

		public PdfNamedDestination() {
			this.type = PdfDestinationType.NamedDestination;
		}

		/// <summary>
		/// The name as it is written in the file (a string or a name object).
		/// </summary>
		internal PdfCosObject CleanWindow {
			get {
				return this.name;
			}
			set {
				this.name = value;
			}
		}

		public string Name {
			get {
				// A name may be a string or, in older files, a name object.
				PdfCosName cosName = this.name as PdfCosName;
				return cosName != null ? cosName.Value.Substring(1) : this.name != null ? this.name.ToString() : null;
			}
			set {
				this.name = value != null ? new PdfCosString(value) : null;
			}
		}

		/// <summary>
		/// The destination the name stands for.
		/// </summary>
		public PdfDestination Destination {
			get {
				return this.destination;
			}
			set {
				this.destination = value;
			}
		}

		internal override PdfCosObject CosDestination {
			get {
				return this.name;
			}
		}
	}
}
