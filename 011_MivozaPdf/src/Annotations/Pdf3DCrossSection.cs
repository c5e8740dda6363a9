/*
 * Wraps one 3D cross-section dictionary and maps its entries to typed properties that read and
 * write the dictionary directly. A new instance starts with /PO at 0.5 and /IV false, while the
 * internal constructor adopts an existing dictionary as it is. Both colour properties store a
 * four-entry array. Its first entry names the colour space and its last three hold components from
 * 0 to 1. Their getters read only that four-entry form.
 */
using System;

namespace Mivoza.Pdf.Annotations {

	public class Pdf3DCrossSection {

		private Mivoza.Pdf.Core.Cos.PdfCosDictionary cosDictionary;

		public Pdf3DCrossSection() {
			cosDictionary = new Mivoza.Pdf.Core.Cos.PdfCosDictionaryContainer();
			cosDictionary[Mivoza.Pdf.Core.PdfNames.PO] = new Mivoza.Pdf.Core.Cos.PdfCosNumber(.5);
			cosDictionary[Mivoza.Pdf.Core.PdfNames.IV] = new Mivoza.Pdf.Core.Cos.PdfCosBoolean(false);
		}

		internal Pdf3DCrossSection(Mivoza.Pdf.Core.Cos.PdfCosDictionary cosDictionary) {
			this.cosDictionary = cosDictionary;
		}

		/// <summary>
		/// Exposes the wrapped dictionary to Pdf3DCrossSectionCollection, which places it in and
		/// removes it from the parent's /SA array.
		/// </summary>
		internal Mivoza.Pdf.Core.Cos.PdfCosDictionary DisableActivator {
			get {
				return cosDictionary;
			}
			set {
				cosDictionary = value;
			}
		}

		/// <summary>
		/// Returns the numbers of the /C array, or null when /C is missing or not an array. The
		/// setter accepts only three values and writes null under /C when given null.
		/// </summary>
		public double[] CenterOfRotation {
			get {
				double[] center = null;
				Mivoza.Pdf.Core.Cos.PdfCosArray array = cosDictionary[Mivoza.Pdf.Core.PdfNames.C] as Mivoza.Pdf.Core.Cos.PdfCosArray;
				if (array != null) {
					center = array.ReadArrayData();
				}
				return center;
			}
			set {
				if (value != null) {
					if (value.Length != 3)
						throw new ArgumentOutOfRangeException("Center", "Center array must have 3 elements.");
					Mivoza.Pdf.Core.Cos.PdfCosArray center = new Mivoza.Pdf.Core.Cos.PdfCosArray(value);
					cosDictionary[Mivoza.Pdf.Core.PdfNames.C] = center;
				} else
					cosDictionary[Mivoza.Pdf.Core.PdfNames.C] = null;
			}
		}

		/// <summary>
		/// Each element is either a number or null, and null is stored as a PDF null object. The
		/// setter requires exactly three elements. Each non-null element must be a boxed double,
		/// because the cast unboxes it and any other boxed type throws InvalidCastException.
		/// </summary>
		public object[] Orientation {
			get {
				object[] orientation = null;
				Mivoza.Pdf.Core.Cos.PdfCosArray orientationArray = cosDictionary[Mivoza.Pdf.Core.PdfNames.O] as Mivoza.Pdf.Core.Cos.PdfCosArray;
				if (orientationArray != null) {
					orientation = new object[orientationArray.Length];
					for (int i = 0; i < orientation.Length; ++i) {
						if (orientationArray.GetElement(i) is Mivoza.Pdf.Core.Cos.PdfCosNull)
							orientation[i] = null;
						else
							orientation[i] = orientationArray.GetElementAsNumber(i);
					}
				}
				return orientation;
			}
			set {
				if (value != null) {
					if (value.Length != 3)
						throw new ArgumentOutOfRangeException("Orientation", "Orientation array must have 3 elements.");
					Mivoza.Pdf.Core.Cos.PdfCosArray orientationArray = new Mivoza.Pdf.Core.Cos.PdfCosArray();
					for (int i = 0; i < value.Length; ++i) {
						if (value[i] == null)
							orientationArray.Add(new Mivoza.Pdf.Core.Cos.PdfCosNull());
						else
							orientationArray.Add(new Mivoza.Pdf.Core.Cos.PdfCosNumber((double)value[i]));
					}
					cosDictionary[Mivoza.Pdf.Core.PdfNames.O] = orientationArray;
				} else
					cosDictionary[Mivoza.Pdf.Core.PdfNames.O] = null;
			}
		}

		/// <summary>
		/// Values are clamped to 0..1 before storing, so 1.4 is written as 1 and -0.2 as 0. With no
		/// /PO the getter returns 0.5.
		/// </summary>
		public double Opacity {
			get {
				return cosDictionary.GetKeyValueAsNumber("/PO", .5);
			}
			set {
				if (value < 0)
					value = 0;
				if (value > 1)
					value = 1;
				cosDictionary[Mivoza.Pdf.Core.PdfNames.PO] = new Mivoza.Pdf.Core.Cos.PdfCosNumber(value);
			}
		}

		public Mivoza.Pdf.Graphics.PdfRgbColor Color {
			get {
				Mivoza.Pdf.Graphics.PdfRgbColor color = null;
				Mivoza.Pdf.Core.Cos.PdfCosArray colors = cosDictionary[Mivoza.Pdf.Core.PdfNames.PC] as Mivoza.Pdf.Core.Cos.PdfCosArray;
				// Index 0 holds the colour-space name that the setter writes, so components are
				// read from indices 1 to 3. A white value stored as 1.0 gives 1 * 255 + 0.5 =
				// 255.5, which truncates to 255.
				if (colors != null && colors.Length == 4) {
					byte r = (byte)(colors.GetElementAsNumber(1) * 255 + 0.5);
					byte g = (byte)(colors.GetElementAsNumber(2) * 255 + 0.5);
					byte b = (byte)(colors.GetElementAsNumber(3) * 255 + 0.5);
					color = new Mivoza.Pdf.Graphics.PdfRgbColor(r, g, b);
				}
				return color;
			}
			set {
				if (value != null) {
					Mivoza.Pdf.Core.Cos.PdfCosArray colors = new Mivoza.Pdf.Core.Cos.PdfCosArray();
					colors.Add(new Mivoza.Pdf.Core.Cos.PdfCosName("/DeviceRGB"));
					colors.Add(new Mivoza.Pdf.Core.Cos.PdfCosNumber(value.R / 255d));
					colors.Add(new Mivoza.Pdf.Core.Cos.PdfCosNumber(value.G / 255d));
					colors.Add(new Mivoza.Pdf.Core.Cos.PdfCosNumber(value.B / 255d));
					cosDictionary[Mivoza.Pdf.Core.PdfNames.PC] = colors;
				} else
					cosDictionary[Mivoza.Pdf.Core.PdfNames.PC] = null;
			}
		}

		public bool VisibleIntersection {
			get {
				// An absent /IV reads as false.
				return cosDictionary.GetKeyValueAsBool("/IV", false);
			}
			set {
				cosDictionary[Mivoza.Pdf.Core.PdfNames.IV] = new Mivoza.Pdf.Core.Cos.PdfCosBoolean(value);
			}
		}

		/// <summary>
		/// Uses the same four-entry layout and rounding as Color, but is kept under /IC instead of
		/// /PC.
		/// </summary>
		public Mivoza.Pdf.Graphics.PdfRgbColor IntersectionColor {
			get {
				Mivoza.Pdf.Graphics.PdfRgbColor color = null;
				Mivoza.Pdf.Core.Cos.PdfCosArray colors = cosDictionary[Mivoza.Pdf.Core.PdfNames.IC] as Mivoza.Pdf.Core.Cos.PdfCosArray;
				if (colors != null && colors.Length == 4) {
					byte r = (byte)(colors.GetElementAsNumber(1) * 255 + 0.5);
					byte g = (byte)(colors.GetElementAsNumber(2) * 255 + 0.5);
					byte b = (byte)(colors.GetElementAsNumber(3) * 255 + 0.5);
					color = new Mivoza.Pdf.Graphics.PdfRgbColor(r, g, b);
				}
				return color;
			}
			set {
				if (value != null) {
					Mivoza.Pdf.Core.Cos.PdfCosArray colors = new Mivoza.Pdf.Core.Cos.PdfCosArray();
					colors.Add(new Mivoza.Pdf.Core.Cos.PdfCosName("/DeviceRGB"));
					colors.Add(new Mivoza.Pdf.Core.Cos.PdfCosNumber(value.R / 255d));
					colors.Add(new Mivoza.Pdf.Core.Cos.PdfCosNumber(value.G / 255d));
					colors.Add(new Mivoza.Pdf.Core.Cos.PdfCosNumber(value.B / 255d));
					cosDictionary[Mivoza.Pdf.Core.PdfNames.IC] = colors;
				} else
					cosDictionary[Mivoza.Pdf.Core.PdfNames.IC] = null;
			}
		}

	}
}
