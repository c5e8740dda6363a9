/*
 * Wraps a 3D lighting scheme dictionary whose /Subtype name selects a lighting style. A new
 * instance starts with the Artwork style, and the internal constructor adopts an existing
 * dictionary.
 */
namespace Mivoza.Pdf.Annotations {
	public class Pdf3DLightingScheme {

		private Mivoza.Pdf.Core.Cos.PdfCosDictionary cosDictionary;

		public Pdf3DLightingScheme() {
			cosDictionary = new Mivoza.Pdf.Core.Cos.PdfCosDictionary();
			Style = Pdf3DLightingStyle.Artwork;
		}

		internal Pdf3DLightingScheme(Mivoza.Pdf.Core.Cos.PdfCosDictionary cosDictionary) {
			this.cosDictionary = cosDictionary;
		}

		internal Mivoza.Pdf.Core.Cos.PdfCosDictionary DisableActivator {
			get {
				return cosDictionary;
			}
			set {
				cosDictionary = value;
			}
		}

		public Pdf3DLightingStyle Style {
			get {
				Pdf3DLightingStyle style = Pdf3DLightingStyle.Artwork;
				// A missing /Subtype, or any name not listed below, reads as Artwork.
				string s = cosDictionary.GetKeyValueAsString("/Subtype", "/Artwork");
				if (s == "/Artwork")
					style = Pdf3DLightingStyle.Artwork;
				else if (s == "/None")
					style = Pdf3DLightingStyle.None;
				else if (s == "/White")
					style = Pdf3DLightingStyle.White;
				else if (s == "/Day")
					style = Pdf3DLightingStyle.Day;
				else if (s == "/Night")
					style = Pdf3DLightingStyle.Night;
				else if (s == "/Hard")
					style = Pdf3DLightingStyle.Hard;
				else if (s == "/Primary")
					style = Pdf3DLightingStyle.Primary;
				else if (s == "/Blue")
					style = Pdf3DLightingStyle.Blue;
				else if (s == "/Red")
					style = Pdf3DLightingStyle.Red;
				else if (s == "/Cube")
					style = Pdf3DLightingStyle.Cube;
				else if (s == "/CAD")
					style = Pdf3DLightingStyle.CAD;
				else if (s == "/Headlamp")
					style = Pdf3DLightingStyle.Headlamp;
				return style;
			}
			set {
				// Writes a slash plus the enum member's name, so Headlamp becomes /Headlamp. The
				// getter maps it back only because each member name equals the name it checks. An
				// undefined numeric value would be written as its number and read back as Artwork.
				cosDictionary[Mivoza.Pdf.Core.PdfNames.Subtype] = new Mivoza.Pdf.Core.Cos.PdfCosName("/" + value.ToString());
			}
		}

	}
}
