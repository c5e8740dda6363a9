/*
 * Wraps a 3D render-mode dictionary and turns its entries into typed properties: two colours, a
 * rendering style, opacity and a crease angle. Reads and writes go straight through to the wrapped
 * dictionary, so each change shows up at once wherever that dictionary is linked. The default
 * constructor fills in a Solid style, opacity 0.5 and crease value 45. The internal constructor
 * wraps a dictionary that already exists and adds no defaults. Owners such as Pdf3DView get the
 * dictionary through DisableActivator and store it under their own key.
 */
using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.CosMap;
using Mivoza.Pdf.Graphics;
namespace Mivoza.Pdf.Annotations
{
	public class Pdf3DRendering
	{
		/// <summary>
		/// Holds every value this class exposes; no property keeps its own copy.
		/// </summary>
		private PdfCosDictionary dictionary;
		public Pdf3DRendering()
		{
			dictionary = new PdfCosDictionaryContainer();
			dictionary[PdfNames.Type] = PdfNames._3DRenderMode;
			dictionary[PdfNames.Subtype] = PdfNames.GetMatchingName("/Solid");
			dictionary[PdfNames.O] = new PdfCosNumber(0.5);
			dictionary[PdfNames.CV] = new PdfCosNumber(45.0);
		}
		internal Pdf3DRendering(PdfCosDictionary dictionary)
		{
			this.dictionary = dictionary;
		}
		/// <summary>
		/// Exposes the wrapped dictionary so a containing view can store it under its RM key; the
		/// setter replaces what every property reads and writes.
		/// </summary>
		internal PdfCosDictionary DisableActivator
		{
			get
			{
				return dictionary;
			}
			set
			{
				dictionary = value;
			}
		}
		public PdfRgbColor AuxiliaryColor
		{
			get
			{
				PdfRgbColor result = null;
				// Expects a colour-space name followed by three components, so any entry whose
				// length is not four gives null; the first element is not checked.
				PdfCosArray pdfCosArray = dictionary[PdfNames.AC] as PdfCosArray;
				if (pdfCosArray != null && pdfCosArray.Length == 4)
				{
					// Each component in 0..1 is scaled to a byte and rounded to nearest, e.g. 0.5
					// * 255 + 0.5 = 128.0, giving 128.
					byte r = (byte)(pdfCosArray.GetElementAsNumber(1) * 255.0 + 0.5);
					byte g = (byte)(pdfCosArray.GetElementAsNumber(2) * 255.0 + 0.5);
					byte b = (byte)(pdfCosArray.GetElementAsNumber(3) * 255.0 + 0.5);
					result = new PdfRgbColor(r, g, b);
				}
				return result;
			}
			set
			{
				if (value != null)
				{
					// Writes the four-element form the getter reads back: DeviceRGB, then R, G and
					// B each divided by 255, e.g. 255 becomes 1.0.
					PdfCosArray pdfCosArray = new PdfCosArray();
					pdfCosArray.Add(PdfNames.DeviceRGB);
					pdfCosArray.Add(new PdfCosNumber((double)value.R / 255.0));
					pdfCosArray.Add(new PdfCosNumber((double)value.G / 255.0));
					pdfCosArray.Add(new PdfCosNumber((double)value.B / 255.0));
					dictionary[PdfNames.AC] = pdfCosArray;
					return;
				}
				dictionary[PdfNames.AC] = null;
			}
		}
		public PdfRgbColor FaceColor
		{
			get
			{
				PdfRgbColor result = null;
				// Reads FC in the same four-element layout as AuxiliaryColor, with the same
				// rounding.
				PdfCosArray pdfCosArray = dictionary[PdfNames.FC] as PdfCosArray;
				if (pdfCosArray != null && pdfCosArray.Length == 4)
				{
					byte r = (byte)(pdfCosArray.GetElementAsNumber(1) * 255.0 + 0.5);
					byte g = (byte)(pdfCosArray.GetElementAsNumber(2) * 255.0 + 0.5);
					byte b = (byte)(pdfCosArray.GetElementAsNumber(3) * 255.0 + 0.5);
					result = new PdfRgbColor(r, g, b);
				}
				return result;
			}
			set
			{
				if (value != null)
				{
					PdfCosArray pdfCosArray = new PdfCosArray();
					pdfCosArray.Add(PdfNames.DeviceRGB);
					pdfCosArray.Add(new PdfCosNumber((double)value.R / 255.0));
					pdfCosArray.Add(new PdfCosNumber((double)value.G / 255.0));
					pdfCosArray.Add(new PdfCosNumber((double)value.B / 255.0));
					dictionary[PdfNames.FC] = pdfCosArray;
					return;
				}
				dictionary[PdfNames.FC] = null;
			}
		}
		public Pdf3DRenderingMode Mode
		{
			get
			{
				Pdf3DRenderingMode result = Pdf3DRenderingMode.Solid;
				// A missing Subtype counts as /Solid, and any name not listed below also falls
				// back to Solid.
				string text = dictionary.GetKeyValueAsString("/Subtype", "/Solid");
				if (text == "/Solid")
				{
					result = Pdf3DRenderingMode.Solid;
				}
				else if (text == "/SolidWireframe")
				{
					result = Pdf3DRenderingMode.SolidWireframe;
				}
				else if (text == "/Transparent")
				{
					result = Pdf3DRenderingMode.Transparent;
				}
				else if (text == "/TransparentWireframe")
				{
					result = Pdf3DRenderingMode.TransparentWireframe;
				}
				else if (text == "/BoundingBox")
				{
					result = Pdf3DRenderingMode.BoundingBox;
				}
				else if (text == "/TransparentBoundingBox")
				{
					result = Pdf3DRenderingMode.TransparentBoundingBox;
				}
				else if (text == "/TransparentBoundingBoxOutline")
				{
					result = Pdf3DRenderingMode.TransparentBoundingBoxOutline;
				}
				else if (text == "/Wireframe")
				{
					result = Pdf3DRenderingMode.Wireframe;
				}
				else if (text == "/ShadedWireframe")
				{
					result = Pdf3DRenderingMode.ShadedWireframe;
				}
				else if (text == "/HiddenWireframe")
				{
					result = Pdf3DRenderingMode.HiddenWireframe;
				}
				else if (text == "/Vertices")
				{
					result = Pdf3DRenderingMode.Vertices;
				}
				else if (text == "/ShadedVertices")
				{
					result = Pdf3DRenderingMode.ShadedVertices;
				}
				else if (text == "/Illustration")
				{
					result = Pdf3DRenderingMode.Illustration;
				}
				else if (text == "/SolidOutline")
				{
					result = Pdf3DRenderingMode.SolidOutline;
				}
				else if (text == "/ShadedIllustration")
				{
					result = Pdf3DRenderingMode.ShadedIllustration;
				}
				return result;
			}
			set
			{
				// Builds the name from the enum member's text, e.g. SolidWireframe becomes
				// /SolidWireframe, so the getter round-trips only while the enum names match the
				// strings compared above.
				dictionary[PdfNames.Subtype] = PdfNames.GetMatchingName("/" + value.ToString());
			}
		}
		public double Opacity
		{
			get
			{
				// Returns 0.5 when O is absent, the same value the default constructor writes.
				return dictionary.GetKeyValueAsNumber("/O", 0.5);
			}
			set
			{
				// Clamps into 0..1 before storing, so setting 1.5 stores 1.0 and setting -2 stores
				// 0.0.
				if (value < 0.0)
				{
					value = 0.0;
				}
				if (value > 1.0)
				{
					value = 1.0;
				}
				dictionary[PdfNames.O] = new PdfCosNumber(value);
			}
		}
		public double CreaseValue
		{
			get
			{
				// Returns 45 when CV is absent, matching the constructor default.
				return dictionary.GetKeyValueAsNumber("/CV", 45.0);
			}
			set
			{
				// Clamps into 0..360, so setting 400 stores 360.
				if (value < 0.0)
				{
					value = 0.0;
				}
				if (value > 360.0)
				{
					value = 360.0;
				}
				dictionary[PdfNames.CV] = new PdfCosNumber(value);
			}
		}
	}
}
