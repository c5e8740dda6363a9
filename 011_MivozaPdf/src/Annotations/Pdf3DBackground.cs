/*
 * Holds the entries of one 3D background dictionary and reads and writes them in place, so each
 * property change lands directly in that dictionary. The public constructor builds a new
 * dictionary with fixed subtype and type names, a DeviceRGB colour space, /EA false and a white
 * colour. The internal constructor adopts a dictionary that already exists and adds nothing to it.
 */
namespace Mivoza.Pdf.Annotations {

	public class Pdf3DBackground {

		private Mivoza.Pdf.Core.Cos.PdfCosDictionary cosDictionary;

		public Pdf3DBackground() {
			cosDictionary = new Mivoza.Pdf.Core.Cos.PdfCosDictionaryContainer();
			cosDictionary[Mivoza.Pdf.Core.PdfNames.Subtype] = Mivoza.Pdf.Core.PdfNames.SC;
			cosDictionary[Mivoza.Pdf.Core.PdfNames.Type] = Mivoza.Pdf.Core.PdfNames._3DBG;
			cosDictionary[Mivoza.Pdf.Core.PdfNames.CS] = Mivoza.Pdf.Core.PdfNames.DeviceRGB;
			cosDictionary[Mivoza.Pdf.Core.PdfNames.EA] = new Mivoza.Pdf.Core.Cos.PdfCosBoolean(false);
			Mivoza.Pdf.Core.Cos.PdfCosArray color = new Mivoza.Pdf.Core.Cos.PdfCosArray(new double[] { 1, 1, 1 });
			cosDictionary[Mivoza.Pdf.Core.PdfNames.C] = color;
		}

		internal Pdf3DBackground(Mivoza.Pdf.Core.Cos.PdfCosDictionary cosDictionary) {
			this.cosDictionary = cosDictionary;
		}

		/// <summary>
		/// Hands the wrapped dictionary to other library code; setting it swaps the dictionary that
		/// every later property call reads and writes.
		/// </summary>
		internal Mivoza.Pdf.Core.Cos.PdfCosDictionary DisableActivator {
			get {
				return cosDictionary;
			}
			set {
				cosDictionary = value;
			}
		}

		public Mivoza.Pdf.Graphics.PdfRgbColor Color {
			get {
				Mivoza.Pdf.Graphics.PdfRgbColor color = null;
				// Only a three-entry array is read; any other length yields null.
				Mivoza.Pdf.Core.Cos.PdfCosArray colors = cosDictionary[Mivoza.Pdf.Core.PdfNames.C] as Mivoza.Pdf.Core.Cos.PdfCosArray;
				if (colors != null && colors.Length == 3) {
					// Each stored component from 0 to 1 becomes a byte by scaling and adding 0.5
					// before truncation, so 0.5 gives 127.5 + 0.5 = 128.
					byte r = (byte)(colors.GetElementAsNumber(0) * 255 + 0.5);
					byte g = (byte)(colors.GetElementAsNumber(1) * 255 + 0.5);
					byte b = (byte)(colors.GetElementAsNumber(2) * 255 + 0.5);
					color = new Mivoza.Pdf.Graphics.PdfRgbColor(r, g, b);
				}
				return color;
			}
			set {
				if (value != null) {
					// As in the constructor, no colour space name is written, so this three-entry
					// form reads back through the getter.
					Mivoza.Pdf.Core.Cos.PdfCosArray coloArray = new Mivoza.Pdf.Core.Cos.PdfCosArray();
					coloArray.Add(new Mivoza.Pdf.Core.Cos.PdfCosNumber(value.R / 255d));
					coloArray.Add(new Mivoza.Pdf.Core.Cos.PdfCosNumber(value.G / 255d));
					coloArray.Add(new Mivoza.Pdf.Core.Cos.PdfCosNumber(value.B / 255d));
					cosDictionary[Mivoza.Pdf.Core.PdfNames.C] = coloArray;
				} else
					cosDictionary[Mivoza.Pdf.Core.PdfNames.C] = null;

			}
		}

		public bool Extend {
			get {
				// An absent /EA reads as false, matching the value the public constructor stores.
				return cosDictionary.GetKeyValueAsBool("/EA", false);
			}
			set {
				cosDictionary[Mivoza.Pdf.Core.PdfNames.EA] = new Mivoza.Pdf.Core.Cos.PdfCosBoolean(value);
			}
		}

	}
}
