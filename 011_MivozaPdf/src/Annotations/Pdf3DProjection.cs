/*
 * Wraps a 3D projection dictionary and translates its names and numbers to typed properties that
 * read and write the dictionary directly. A new instance is a perspective projection with
 * automatic near and far clipping and a 90 degree field of view. The internal constructor adopts
 * an existing dictionary. Scaling is stored under one of two keys picked by the current projection
 * type, so the type must be set before the scale.
 */
using System;

namespace Mivoza.Pdf.Annotations {

	public class Pdf3DProjection {

		private Mivoza.Pdf.Core.Cos.PdfCosDictionary cosDictionary;

		public Pdf3DProjection() {
			cosDictionary = new Mivoza.Pdf.Core.Cos.PdfCosDictionaryContainer();
			cosDictionary[Mivoza.Pdf.Core.PdfNames.Subtype] = new Mivoza.Pdf.Core.Cos.PdfCosString("/P");
			cosDictionary[Mivoza.Pdf.Core.PdfNames.CS] = new Mivoza.Pdf.Core.Cos.PdfCosString("/ANF");
			cosDictionary[Mivoza.Pdf.Core.PdfNames.FOV] = new Mivoza.Pdf.Core.Cos.PdfCosNumber(90);
		}

		internal Pdf3DProjection(Mivoza.Pdf.Core.Cos.PdfCosDictionary cosDictionary) {
			this.cosDictionary = cosDictionary;
		}

		internal Mivoza.Pdf.Core.Cos.PdfCosDictionary DisableActivator {
			get {
				return cosDictionary;
			}
		}

		public Pdf3DProjectionType Type {
			get {
				// A missing /Subtype reads as orthographic, and any value other than /O reads as
				// perspective.
				string s = cosDictionary.GetKeyValueAsString("/Subtype", "/O");
				if (s == "/O")
					return Pdf3DProjectionType.Orthographic;
				else
					return Pdf3DProjectionType.Perspective;
			}
			set {
				string s = value == Pdf3DProjectionType.Orthographic ? "/O" : "/P";
				cosDictionary[Mivoza.Pdf.Core.PdfNames.Subtype] = new Mivoza.Pdf.Core.Cos.PdfCosString(s);
			}
		}

		public Pdf3DProjectionClippingStyle ClippingStyle {
			get {
				// A missing /CS reads as automatic, and any value other than /ANF reads as
				// explicit.
				string s = cosDictionary.GetKeyValueAsString("/CS", "/ANF");
				if (s == "/ANF")
					return Pdf3DProjectionClippingStyle.AutomaticNearFar;
				else
					return Pdf3DProjectionClippingStyle.ExplicitNearFar;
			}
			set {
				string s = value == Pdf3DProjectionClippingStyle.AutomaticNearFar ? "/ANF" : "/XNF";
				cosDictionary[Mivoza.Pdf.Core.PdfNames.CS] = new Mivoza.Pdf.Core.Cos.PdfCosString(s);
			}
		}

		/// <summary>
		/// Near and far distances are stored without checks, and absent entries read as 0.
		/// </summary>
		public double FarClippingDistance {
			get {
				return cosDictionary.GetKeyValueAsNumber("/F", 0);
			}
			set {
				cosDictionary[Mivoza.Pdf.Core.PdfNames.F] = new Mivoza.Pdf.Core.Cos.PdfCosNumber(value);
			}
		}

		public double NearClippingDistance {
			get {
				return cosDictionary.GetKeyValueAsNumber("/N", 0);
			}
			set {
				cosDictionary[Mivoza.Pdf.Core.PdfNames.N] = new Mivoza.Pdf.Core.Cos.PdfCosNumber(value);
			}
		}

		public double FieldOfView {
			get {
				return cosDictionary.GetKeyValueAsNumber("/FOV", 0);
			}
			set {
				// Clamped to 0..180, so 200 is stored as 180. An absent /FOV reads as 0.
				if (value > 180)
					value = 180;
				if (value < 0)
					value = 0;
				cosDictionary[Mivoza.Pdf.Core.PdfNames.FOV] = new Mivoza.Pdf.Core.Cos.PdfCosNumber(value);
			}
		}

		public double Scaling {
			get {
				// Reads /OS for orthographic and /PS for perspective. Switching Type after setting
				// a scale makes the getter read the other key, which returns 0 when absent.
				if (Type == Pdf3DProjectionType.Orthographic)
					return cosDictionary.GetKeyValueAsNumber("/OS", 0);
				else
					return cosDictionary.GetKeyValueAsNumber("/PS", 0);
			}
			set {
				if (value < 0)
					value = 0;
				if (Type == Pdf3DProjectionType.Orthographic) {
					cosDictionary[Mivoza.Pdf.Core.PdfNames.OS] = new Mivoza.Pdf.Core.Cos.PdfCosNumber(value);
				} else
					cosDictionary[Mivoza.Pdf.Core.PdfNames.PS] = new Mivoza.Pdf.Core.Cos.PdfCosNumber(value);
			}
		}

		public Pdf3DProjectionOrthoScaleStrategy OrthoScaleStrategy {
			get {
				Pdf3DProjectionOrthoScaleStrategy ms = Pdf3DProjectionOrthoScaleStrategy.Absolute;
				// A missing /OB, /Absolute and any unlisted name all read as Absolute.
				string s = cosDictionary.GetKeyValueAsString("/OB", "");
				switch (s) {
					case "/W":
						ms = Pdf3DProjectionOrthoScaleStrategy.Width;
						break;
					case "/H":
						ms = Pdf3DProjectionOrthoScaleStrategy.Height;
						break;
					case "/Min":
						ms = Pdf3DProjectionOrthoScaleStrategy.Min;
						break;
					case "/Max":
						ms = Pdf3DProjectionOrthoScaleStrategy.Max;
						break;
				}
				return ms;
			}
			set {
				// Absolute, and any value not listed below, is written as /Absolute.
				string s = "/Absolute";
				switch (value) {
					case Pdf3DProjectionOrthoScaleStrategy.Width:
						s = "/W";
						break;
					case Pdf3DProjectionOrthoScaleStrategy.Height:
						s = "/H";
						break;
					case Pdf3DProjectionOrthoScaleStrategy.Min:
						s = "/Min";
						break;
					case Pdf3DProjectionOrthoScaleStrategy.Max:
						s = "/Max";
						break;
				}
				cosDictionary[Mivoza.Pdf.Core.PdfNames.OB] = Mivoza.Pdf.Core.PdfNames.GetMatchingName(s);
			}
		}

	}

}
