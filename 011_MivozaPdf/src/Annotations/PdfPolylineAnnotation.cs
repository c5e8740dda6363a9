/*
 * Models a polyline annotation whose geometry lives in the /Vertices array of its COS dictionary.
 * The vertices are stored in page coordinates and exposed through Points in visual coordinates.
 * The Points setter also recomputes /Rect as a padded bounding box. Every style setter writes its
 * COS entry and then calls CreateAppearance, which regenerates the normal appearance stream from
 * the dictionary. Points can only be set once the annotation is on a page, because the coordinate
 * conversion needs the page.
 */
using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Annotations
{
	public class PdfPolylineAnnotation : PdfMarkupAnnotation
	{
		/// <summary>
		/// Builds a fresh dictionary. /Rect is a one-unit placeholder until Points is set, and the
		/// three-component /C reads back through LineColor as pure red RGB.
		/// </summary>
		public PdfPolylineAnnotation()
		{
			CosDict[PdfNames.Subtype] = PdfNames.PolyLine;
			CosDict[PdfNames.Rect] = new PdfCosArray(new double[] { 0, 0, 1, 1 });
			CosDict[PdfNames.C] = new PdfCosArray(new double[] { 1, 0, 0 });
			annotationType = PdfAnnotationType.Polyline;
			CreateAppearance();
		}

		/// <summary>
		/// Wraps an existing dictionary without calling CreateAppearance, so any /AP already
		/// present stays until a setter runs.
		/// </summary>
		internal PdfPolylineAnnotation(PdfCosDictionary dictionary): base(dictionary)
		{
			annotationType = PdfAnnotationType.Polyline;
		}

		public PdfPoint[] Points
		{
			get
			{
				// Stays null, not an empty array, when /Vertices is missing or empty.
				PdfPoint[] points = null;
				PdfCosArray vertices = CosDict[PdfNames.Vertices] as PdfCosArray;
				if (vertices != null && vertices.Length > 0)
				{
					// Integer division pairs the numbers as x,y and drops an odd trailing number,
					// so five numbers give two points.
					points = new PdfPoint[vertices.Length / 2];

					for (int i = 0; i < points.Length; i++)
					{
						double x = vertices.GetElementAsNumber(i * 2);
						double y = vertices.GetElementAsNumber(i * 2 + 1);

						// Without a page no conversion is possible, so raw page-space coordinates
						// are returned.
						if (Page != null)
						{
							points[i] = PageHelper.PageToVisual(new PdfPoint(x, y), Page);
						}
						else
						{
							points[i] = new PdfPoint(x, y);
						}
					}
				}
				return points;
			}
			set
			{
				// VisualToPage below needs the page, so this check comes before anything is
				// written.
				if (Page == null)
				{
					throw new System.ArgumentException("You must add the annotation to a page before setting the Points property.");
				}
				if (value == null)
				{
					CosDict[PdfNames.Vertices] = null;
					CreateAppearance();
					return;
				}
				else
				{
					double minx = 999999, miny = 999999, maxx = -999999, maxy = -999999;
					bool hasPoints = false;

					PdfCosArray vertices = new PdfCosArray();
					// The new array replaces /Vertices before the loop fills it, so previously set
					// points are discarded.
					CosDict[PdfNames.Vertices] = vertices;

					for (int i = 0; i < value.Length; i++)
					{
						// Null entries are skipped rather than stored, so they leave no vertex.
						if (value[i] != null)
						{
							PdfPoint p = PageHelper.VisualToPage(value[i], Page);
							vertices.Add(new PdfCosNumber(p.X));
							vertices.Add(new PdfCosNumber(p.Y));

							if (p.X < minx) minx = p.X;
							if (p.X > maxx) maxx = p.X;
							if (p.Y < miny) miny = p.Y;
							if (p.Y > maxy) maxy = p.Y;

							hasPoints = true;
						}
					}

					// If every entry was null, /Vertices stays empty and /Rect keeps its previous
					// value.
					if (hasPoints)
					{
						// Pads 25 units on each side, so page points (10,20) and (110,70) give
						// [-15, -5, 135, 95].
						CosDict[PdfNames.Rect] = new PdfCosArray(new double[] { minx - 25, miny - 25, maxx + 25, maxy + 25 });
					}
				}
				// Cleared points are redrawn in the null branch above, so no stale shape is kept.
				CreateAppearance();
			}
		}

		public override PdfVisualRectangle VisualRectangle
		{
			get
			{
				return base.VisualRectangle;
			}
			// Always throws, because /Rect is derived from the vertices in the Points setter.
			set
			{
				throw new System.InvalidOperationException("VisualRectangle property cannot be set for polyline / polygon annotations, use the Points property instead.");
			}
		}

		public PdfColor InteriorColor
		{
			get
			{
				PdfColor color = null;
				// The component count picks the color model: 1 is gray, 3 is RGB and 4 is CMYK,
				// and any other count returns null. RGB components scale to bytes with rounding,
				// so 0.5 gives 128.
				PdfCosArray colorCos = CosDict[PdfNames.IC] as PdfCosArray;
				if (colorCos != null)
				{
					double[] c = colorCos.ReadArrayData();
					switch (c.Length)
					{
						case 1: color = new PdfGrayColor(c[0]); break;
						case 3: color = new PdfRgbColor((byte)(255.0 * c[0] + 0.5), (byte)(255.0 * c[1] + 0.5), (byte)(255.0 * c[2] + 0.5)); break;
						case 4: color = new PdfCmykColor(c[0], c[1], c[2], c[3]); break;
					}
				}
				return color;
			}
			set
			{
				// The getter builds a new object on each call, so this reference test skips work
				// only when both the old and the new value are null.
				if ((object)this.InteriorColor != (object)value)
				{
					if (value != null)
					{
						if (value.ColorSpace.Type != PdfColorSpaceType.Gray && value.ColorSpace.Type != PdfColorSpaceType.Rgb && value.ColorSpace.Type != PdfColorSpaceType.Cmyk)
						{
							throw new System.ArgumentOutOfRangeException("InteriorColor", "InteriorColor must be Gray, RGB or CMYK.");
						}
						// Components are stored as given, so the getter later picks the model from
						// their count.
						double[] c = value.Components;
						CosDict[PdfNames.IC] = new PdfCosArray(c);
					}
					else
					{
						CosDict[PdfNames.IC] = null;
					}
					CreateAppearance();
				}
			}
		}

		public PdfColor LineColor
		{
			get
			{
				PdfColor color = null;
				PdfCosArray colorCos = CosDict[PdfNames.C] as PdfCosArray;
				if (colorCos != null)
				{
					double[] c = colorCos.ReadArrayData();
					switch (c.Length)
					{
						case 1: color = new PdfGrayColor(c[0]); break;
						case 3: color = new PdfRgbColor((byte)(255.0 * c[0] + 0.5), (byte)(255.0 * c[1] + 0.5), (byte)(255.0 * c[2] + 0.5)); break;
						case 4: color = new PdfCmykColor(c[0], c[1], c[2], c[3]); break;
					}
				}
				return color;
			}
			set
			{
				// Unlike InteriorColor there is no change test here, so every assignment rebuilds
				// the appearance.
				if (value != null)
				{
					if (value.ColorSpace.Type != PdfColorSpaceType.Gray && value.ColorSpace.Type != PdfColorSpaceType.Rgb && value.ColorSpace.Type != PdfColorSpaceType.Cmyk)
					{
						throw new System.ArgumentOutOfRangeException("LineColor", "LineColor must be Gray, RGB or CMYK.");
					}
					double[] c = value.Components;
					CosDict[PdfNames.C] = new PdfCosArray(c);
				}
				else
				{
					CosDict[PdfNames.C] = null;
				}
				CreateAppearance();
			}
		}

		public double LineWidth
		{
			get
			{
				// Defaults to 1 when /BS or its /W entry is absent.
				double width = 1;

				PdfCosDictionary borderStyle = CosDict[PdfNames.BS] as PdfCosDictionary;
				if (borderStyle != null)
				{
					width = borderStyle.GetKeyValueAsNumber("/W", 1);
				}
				return width;
			}
			set
			{
				if (value < 0)
				{
					throw new System.ArgumentOutOfRangeException("LineWidth");
				}
				// Compares against the getter, so assigning 1 to an annotation without /BS writes
				// nothing.
				if (value != LineWidth)
				{
					PdfCosDictionary borderStyle = CosDict[PdfNames.BS] as PdfCosDictionary;
					if (borderStyle == null)
					{
						borderStyle = new PdfCosDictionary();
						CosDict[PdfNames.BS] = borderStyle;

						// A newly created border-style dictionary gets its style key set to
						// PdfNames.S alongside the width.
						borderStyle[PdfNames.S] = PdfNames.S;
					}

					borderStyle[PdfNames.W] = new PdfCosNumber(value);
					CreateAppearance();
				}
			}
		}

		/// <summary>
		/// Rebuilds the whole normal appearance from the current dictionary and replaces /AP;
		/// nothing from the previous appearance is reused.
		/// </summary>
		internal override void CreateAppearance()
		{
			PdfCosStream normalAppearance = new PdfCosStream();
			normalAppearance[PdfNames.Type] = PdfNames.XObject;
			normalAppearance[PdfNames.Subtype] = PdfNames.Form;
			normalAppearance[PdfNames.FormType] = new PdfCosNumber(1);

			PdfCosArray procSet = new PdfCosArray();
			procSet.Add(PdfNames.PDF);

			PdfCosDictionary resources = new PdfCosDictionary();
			resources[PdfNames.ProcSet] = procSet;

			string op = "";

			// An opacity in [0, 1) adds a graphics-state resource named Opacity that sets both
			// stroke (CA) and fill (ca) alpha, and invokes it first in the stream; at 1 nothing is
			// written.
			if (Opacity < 1 && Opacity >= 0)
			{
				PdfCosDictionaryContainer gstate = new PdfCosDictionaryContainer();
				gstate[PdfNames.Type] = PdfNames.ExtGState;
				gstate[PdfNames.CA] = new PdfCosNumber(Opacity);
				gstate[PdfNames.ca] = new PdfCosNumber(Opacity);

				PdfCosDictionary extGState = new PdfCosDictionary();
				extGState["/Opacity"] = gstate;

				resources[PdfNames.ExtGState] = extGState;
				op = "/Opacity gs\r\n";
			}

			normalAppearance[PdfNames.Resources] = resources;
			normalAppearance.InternalStream = new PdfBlockStream();
			PdfSyntaxWriter.WriteText(normalAppearance.InternalStream, op);

			// The lower-left corner of /Rect becomes the stream origin for the vertex offsets
			// below.
			PdfStandardRectangle visualRectangle = Rectangle;

			double w = visualRectangle.Width;
			double h = visualRectangle.Height;

			int rotation = Rotation;

			double nw;
			double nh;

			// For quarter turns, width and height swap and a scale is written. A 200×100 rect
			// gives w=100, h=200, nw=2 and nh=0.5, which emits 0.5 0 0 2 0 0 cm.
			if (rotation == 90 || rotation == -90 || rotation == 270 || rotation == -270)
			{
				w = visualRectangle.Height;
				h = visualRectangle.Width;
				nw = visualRectangle.Width / w;
				nh = visualRectangle.Height / h;
				PdfSyntaxWriter.WriteReals(normalAppearance.InternalStream, new double[] { nh, 0, 0, nw });
				PdfSyntaxWriter.WriteText(normalAppearance.InternalStream, "0 0 cm\n");
			}

			double[] bbox = new double[] { 0, 0, w, h };

			normalAppearance[PdfNames.BBox] = new PdfCosArray(bbox);

			double[] matrix = ContentStreamBuilder.BoxRotationMatrix(bbox, rotation);

			normalAppearance[PdfNames.Matrix] = new PdfCosArray(matrix);

			double lw = LineWidth;

			// Indexed by shouldStroke, where stroking adds 2 and filling adds 1: 0 paints nothing,
			// 1 is f, 2 is S and 3 is B for fill and stroke together.
			string[] paintOperator = new string[] { "", "f", "S", "B" };

			int shouldStroke = 0;

			// A zero width disables stroking even when a line color is set.
			if (LineColor != null && lw > 0)
			{
				// l is the number of components placed in doubleBuffer; the true and false flags
				// separate this stroke color from the fill color below.
				int l = LineColor.GetComponents(doubleBuffer, 0);
				PdfSyntaxWriter.WriteDeviceColor(normalAppearance.InternalStream, doubleBuffer, 0, l, true);
				shouldStroke = 2;
			}

			if (InteriorColor != null)
			{
				int l = InteriorColor.GetComponents(doubleBuffer, 0);
				PdfSyntaxWriter.WriteDeviceColor(normalAppearance.InternalStream, doubleBuffer, 0, l, false);
				shouldStroke++;
			}

			if (lw > 0)
			{
				PdfSyntaxWriter.WriteReals(normalAppearance.InternalStream, new double[] { lw });
				PdfSyntaxWriter.WriteText(normalAppearance.InternalStream, "w\n");
			}

			PdfCosArray verticesCos = CosDict[PdfNames.Vertices] as PdfCosArray;
			if (verticesCos != null && verticesCos.Length > 0)
			{
				double[] vertices = verticesCos.ReadArrayData();
				if (vertices.Length > 1)
				{
					// Vertices are in page space, so subtracting the rect's lower-left moves them
					// into the form's bbox space: vertex (110,70) with rect [-15,-5,…] becomes
					// (125,75).
					double x = vertices[0] - visualRectangle.LLX;
					double y = vertices[1] - visualRectangle.LLY;
					PdfSyntaxWriter.WriteReals(normalAppearance.InternalStream, new double[] { x, y });
					PdfSyntaxWriter.WriteText(normalAppearance.InternalStream, "m\n");
				}

				// With an odd count the trailing number is skipped, as the Points getter drops it.
				for (int i = 2; i + 1 < vertices.Length; i += 2)
				{
					double x = vertices[i] - visualRectangle.LLX;
					double y = vertices[i + 1] - visualRectangle.LLY;
					PdfSyntaxWriter.WriteReals(normalAppearance.InternalStream, new double[] { x, y });
					PdfSyntaxWriter.WriteText(normalAppearance.InternalStream, "l\n");
				}

				// Painting needs at least two full points (four numbers); a single point only
				// moves the current point.
				if (vertices.Length > 3)
				{
					// Only the polygon type closes the path with h before the paint operator.
					if (annotationType == PdfAnnotationType.Polygon) PdfSyntaxWriter.WriteText(normalAppearance.InternalStream, "h ");
					PdfSyntaxWriter.WriteText(normalAppearance.InternalStream, paintOperator[shouldStroke] + "\n");
				}
			}

			// Compresses the content with Flate, so /Filter must name FlateDecode for readers to
			// decode it.
			normalAppearance.InternalStream = StreamFilters.FlateEncode(normalAppearance.InternalStream);

			normalAppearance[PdfNames.Filter] = PdfNames.FlateDecode;

			PdfCosDictionary ap = new PdfCosDictionary();
			ap[PdfNames.N] = normalAppearance;

			CosDict[PdfNames.AP] = ap;

			// Also keeps the stream as the in-memory appearance object.
			appearance = new PdfAnnotationAppearance(normalAppearance);
		}
	}
}
