/*
 * Wraps one 3D node dictionary and exposes its name, opacity, visibility and twelve-number matrix
 * as properties that read and write the dictionary directly. The internal constructor adopts an
 * existing dictionary, such as those loaded by Pdf3DNodeCollection.
 */
using System;

namespace Mivoza.Pdf.Annotations {
	public class Pdf3DNode {

		private Mivoza.Pdf.Core.Cos.PdfCosDictionary cosDictionary;

		public Pdf3DNode() {
			cosDictionary = new Mivoza.Pdf.Core.Cos.PdfCosDictionaryContainer();
			// Passes through the Opacity setter's clamp, so 100 is stored as 1.
			Opacity = 100;
		}

		internal Pdf3DNode(Mivoza.Pdf.Core.Cos.PdfCosDictionary cosDictionary) {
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

		public string Name {
			get {
				return cosDictionary.GetKeyValueAsString("/N", null);
			}
			set {
				// Null or empty names are refused with ArgumentNullException. The getter returns
				// null when /N is absent.
				if (string.IsNullOrEmpty(value))
					throw new ArgumentNullException("Name", "Name cannot be null or empty.");
				cosDictionary[Mivoza.Pdf.Core.PdfNames.N] = new Mivoza.Pdf.Core.Cos.PdfCosString(value);
			}
		}

		public double Opacity {
			get {
				// An absent /O reads as 1, the same value the public constructor ends up storing.
				return cosDictionary.GetKeyValueAsNumber("/O", 1);
			}
			set {
				if (value < 0)
					value = 0;
				if (value > 1)
					value = 1;
				cosDictionary[Mivoza.Pdf.Core.PdfNames.O] = new Mivoza.Pdf.Core.Cos.PdfCosNumber(value);
			}
		}

		public bool Visible {
			get {
				// An absent /V reads as visible.
				return cosDictionary.GetKeyValueAsBool("/V", true);
			}
			set {
				cosDictionary[Mivoza.Pdf.Core.PdfNames.V] = new Mivoza.Pdf.Core.Cos.PdfCosBoolean(value);
			}
		}

		public double[] Matrix {
			get {
				double[] matrix = null;
				Mivoza.Pdf.Core.Cos.PdfCosArray array = cosDictionary[Mivoza.Pdf.Core.PdfNames.M] as Mivoza.Pdf.Core.Cos.PdfCosArray;
				if (array != null) {
					matrix = array.ReadArrayData();
				}
				return matrix;
			}
			set {
				if (value != null) {
					// Only twelve-element arrays are stored, and null writes null under /M.
					if (value.Length != 12)
						throw new ArgumentOutOfRangeException("Matrix", "Matrix array must have 12 elements.");
					Mivoza.Pdf.Core.Cos.PdfCosArray matrix = new Mivoza.Pdf.Core.Cos.PdfCosArray(value);
					cosDictionary[Mivoza.Pdf.Core.PdfNames.M] = matrix;
				} else
					cosDictionary[Mivoza.Pdf.Core.PdfNames.M] = null;
			}
		}
	}
}
