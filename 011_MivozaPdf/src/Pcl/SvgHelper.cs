using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Xml;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.PdfFunctions;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace Mivoza.Pdf.Pcl
{
	class SvgHelper
	{
		/// <summary>
		/// Finds the element whose id matches the URL or fragment reference held in the given
		/// attribute. It searches only "defs" children of each ancestor, nearest ancestor first. It
		/// returns null when the attribute is missing or nothing matches.
		/// </summary>
		internal static XmlNode ShowTemplate(XmlNode logID, XmlName childWindow)
		{
			XmlNode result = null;

			var name_id = new XmlName("id");

			string fill = null;
			if (logID.Attributes.TryGetValue(childWindow, out fill))
			{
				// "url(#a)" becomes "#a", and the leading '#' is then removed so the result can be
				// compared with the raw id.
				if (fill.StartsWith("url("))
					fill = fill.Substring(4, fill.Length - 5);

				if (fill.StartsWith("#"))
					fill = fill.Substring(1);

				for (var checkNode = logID.ParentNode; checkNode != null; checkNode = checkNode.ParentNode)
				{
					for (int n = 0; n < checkNode.ChildNodes.Count; n++)
					{
						if (checkNode.ChildNodes[n].Name.Value == "defs")
						{
							var defs = checkNode.ChildNodes[n];
							for (int m = 0; m < defs.ChildNodes.Count; m++)
							{
								string nodeId = null;
								defs.ChildNodes[m].Attributes.TryGetValue(name_id, out nodeId);
								if (nodeId == fill)
								{
									result = defs.ChildNodes[m];
									break;
								}
							}
						}
					}

					if (result != null)
						break;
				}
			}

			return result;
		}

		/// <summary>
		/// Works like the defs lookup, but it matches only clipPath elements. These may be direct
		/// children of an ancestor or sit inside one of its defs.
		/// </summary>
		internal static XmlNode DisableActivator(XmlNode logID, XmlName childWindow)
		{
			XmlNode result = null;

			var name_id = new XmlName("id");

			string fill = null;
			if (logID.Attributes.TryGetValue(childWindow, out fill))
			{
				if (fill.StartsWith("url("))
					fill = fill.Substring(4, fill.Length - 5);

				if (fill.StartsWith("#"))
					fill = fill.Substring(1);

				for (var checkNode = logID.ParentNode; checkNode != null; checkNode = checkNode.ParentNode)
				{
					for (int n = 0; n < checkNode.ChildNodes.Count; n++)
					{
						if (checkNode.ChildNodes[n].Name.Value == "clipPath")
						{
							string nodeId = null;
							checkNode.ChildNodes[n].Attributes.TryGetValue(name_id, out nodeId);
							if (nodeId == fill)
							{
								result = checkNode.ChildNodes[n];
								// This break ends only the child loop. The check after the loop is
								// what stops the climb up the ancestors.
								break;
							}
						}

						if (checkNode.ChildNodes[n].Name.Value == "defs")
						{
							var defs = checkNode.ChildNodes[n];
							for (int m = 0; m < defs.ChildNodes.Count; m++)
							{
								string nodeId = null;
								defs.ChildNodes[m].Attributes.TryGetValue(name_id, out nodeId);
								if (defs.ChildNodes[m].Name.Value == "clipPath" && nodeId == fill)
								{
									result = defs.ChildNodes[m];
									break;
								}
							}
						}
					}

					if (result != null)
						break;
				}
			}

			return result;
		}

		internal static XmlNode DisconnectDockingPane(XmlNode logID, XmlName childWindow)
		{
			return DisconnectDockingPane(logID, childWindow, new HashSet<XmlNode>());
		}

		/// <summary>
		/// Resolves a gradient reference and then follows the xlink:href chain. The visited set
		/// stops a cyclic chain from recursing forever.
		/// </summary>
		static XmlNode DisconnectDockingPane(XmlNode logID, XmlName childWindow, HashSet<XmlNode> visited)
		{
			XmlNode result = null;

			var name_id = new XmlName("id");

			string fill = null;
			if (logID.Attributes.TryGetValue(childWindow, out fill))
			{
				if (fill.StartsWith("url("))
					fill = fill.Substring(4, fill.Length - 5);

				if (fill.StartsWith("#"))
					fill = fill.Substring(1);

				for (var checkNode = logID.ParentNode; checkNode != null; checkNode = checkNode.ParentNode)
				{
					for (int n = 0; n < checkNode.ChildNodes.Count; n++)
					{
						if (checkNode.ChildNodes[n].Name.Value == "linearGradient" || checkNode.ChildNodes[n].Name.Value == "radialGradient")
						{
							string nodeId = null;
							checkNode.ChildNodes[n].Attributes.TryGetValue(name_id, out nodeId);
							if (nodeId == fill)
							{
								result = checkNode.ChildNodes[n];
								break;
							}
						}

						if (checkNode.ChildNodes[n].Name.Value == "defs")
						{
							var defs = checkNode.ChildNodes[n];
							for (int m = 0; m < defs.ChildNodes.Count; m++)
							{
								string nodeId = null;
								defs.ChildNodes[m].Attributes.TryGetValue(name_id, out nodeId);
								if (defs.ChildNodes[m].Name.Value == "linearGradient" || defs.ChildNodes[m].Name.Value == "radialGradient")
								{
									if (nodeId == fill)
									{
										result = defs.ChildNodes[m];
										break;
									}
								}
							}
						}
					}

					if (result != null)
						break;
				}
			}

			if (result != null)
			{
				var xlink_href = new XmlName("xlink:href");
				// When the referring gradient names another gradient, the geometry attributes it
				// sets are copied onto the referenced node. That node, which holds the stops, is
				// then returned in place of the referring one.
				if (visited.Add(result) && result.Attributes.ContainsKey(xlink_href))
				{
					var referred = DisconnectDockingPane(result, xlink_href, visited);
					if (referred != null)
					{
						BuildNode(result, referred, new string[] {
							"gradientUnits", "x1", "y1", "x2", "y2", "cx", "cy", "r", "fx", "fy"
						});
					}

					result = referred;
				}
			}

			return result;
		}

		/// <summary>
		/// Copies each listed attribute that the source node has onto the target node, overwriting
		/// the target's value. Attributes the source lacks are left as they are on the target.
		/// </summary>
		static void BuildNode(XmlNode logID, XmlNode childWindow, string[] optionsMap)
		{
			for (int n = 0; n < optionsMap.Length; n++)
			{
				var attrName = new XmlName(optionsMap[n]);

				if (logID.Attributes.ContainsKey(attrName))
					childWindow.Attributes[attrName] = logID.Attributes[attrName];
			}
		}

		/// <summary>
		/// Turns a gradient reference into a pattern color placed inside the given box. If the
		/// reference resolves to nothing, or to an element that is neither gradient kind, the
		/// default is returned.
		/// </summary>
		internal static PdfColor DisconnectEditor(XmlNode logID, XmlName childWindow, PdfVisualRectangle optionsMap, PdfColor fontInitialized /* default color */)
		{
			var result = fontInitialized;
			var referred = DisconnectDockingPane(logID, childWindow);
			if (referred != null)
			{
				if (referred.Name.Value == "linearGradient")
					result = QuoteOptions(referred, optionsMap);

				if (referred.Name.Value == "radialGradient")
					result = ExitDrive(referred, optionsMap);
			}

			return result;
		}

		private static double SelectFraction(XmlNode logID, XmlName childWindow, double optionsMap)
		{
			bool percent;
			var result = SelectProcess(logID, childWindow, optionsMap, out percent);
			return percent ? result / 100d : result;
		}

		static PdfColor QuoteOptions(XmlNode logID, PdfVisualRectangle childWindow)
		{
			var x1 = SelectFraction(logID, new XmlName("x1"), 0d);
			var y1 = SelectFraction(logID, new XmlName("y1"), 0d);
			var x2 = SelectFraction(logID, new XmlName("x2"), 1d);
			var y2 = SelectFraction(logID, new XmlName("y2"), 1d);

			string gradientUnits = "objectBoundingBox";
			// When the attribute is missing, TryGetValue sets the string to null, so the default
			// has to be assigned again.
			if (!logID.Attributes.TryGetValue(new XmlName("gradientUnits"), out gradientUnits))
				gradientUnits = "objectBoundingBox";

			// In bounding-box units the coordinates are fractions of the box. For example, x1 =
			// 0.5 in a box with Left 10 and Width 100 gives 60.
			if (gradientUnits == "objectBoundingBox")
			{
				x1 = childWindow.Left + childWindow.Width * x1;
				y1 = childWindow.Top + childWindow.Height * y1;
				x2 = childWindow.Left + childWindow.Width * x2;
				y2 = childWindow.Top + childWindow.Height * y2;
			}

			var func = CleanWindow(logID);

			var axial = new PdfAxialShading()
			{
				ExtendStart = true,
				ExtendEnd = true,
				ColorSpace = new PdfRgbColorSpace(),
				Function = func,
				StartPoint = new PdfPoint(x1, y1),
				EndPoint = new PdfPoint(x2, y2),
			};

			var shadingPattern = new PdfShadingPattern(axial);
			var patternColorSpace = new PdfPatternColorSpace(shadingPattern);

			return new PdfPatternColor(patternColorSpace);
		}

		static PdfColor ExitDrive(XmlNode logID, PdfVisualRectangle childWindow)
		{
			var cx = SelectFraction(logID, new XmlName("cx"), 0d);
			var cy = SelectFraction(logID, new XmlName("cy"), 0d);
			var r = SelectFraction(logID, new XmlName("r"), 0.5d);
			var fx = SelectFraction(logID, new XmlName("fx"), 1d);
			var fy = SelectFraction(logID, new XmlName("fy"), 1d);

			string gradientUnits = "objectBoundingBox";
			if (!logID.Attributes.TryGetValue(new XmlName("gradientUnits"), out gradientUnits))
				gradientUnits = "objectBoundingBox";

			if (gradientUnits == "objectBoundingBox")
			{
				cx = childWindow.Left + childWindow.Width * cx;
				cy = childWindow.Top + childWindow.Height * cy;
				r = childWindow.Width * r;
				fx = childWindow.Left + childWindow.Width * fx;
				fy = childWindow.Top + childWindow.Height * fy;
			}

			var func = CleanWindow(logID);

			var radial = new PdfRadialShading()
			{
				ExtendStart = true,
				ExtendEnd = true,
				ColorSpace = new PdfRgbColorSpace(),
				Function = func,
				StartCircleCenter = new PdfPoint(fx, fy),
				StartCircleRadius = 0d,
				EndCircleCenter = new PdfPoint(cx, cy),
				EndCircleRadius = r
			};

			var shadingPattern = new PdfShadingPattern(radial);
			var patternColorSpace = new PdfPatternColorSpace(shadingPattern);

			return new PdfPatternColor(patternColorSpace);
		}

		/// <summary>
		/// Builds the color function from the stop children. It uses a single linear interpolation
		/// for two stops and a stitching function for more than two. Every child is read as a stop,
		/// and at least one child is required, because bounds[0] is read directly.
		/// </summary>
		static PdfFunction CleanWindow(XmlNode logID)
		{
			PdfFunction func = null;

			List<double> bounds = new List<double>();
			List<PdfColor> colors = new List<PdfColor>();

			bool unsed;
			for (int n = 0; n < logID.ChildNodes.Count; n++)
			{
				var stop = logID.ChildNodes[n];

				var offset = SelectProcess(stop, new XmlName("offset"), 0d, out unsed);
				// A percentage offset is reduced to a fraction. For example, "40%" becomes 0.4.
				if (unsed)
					offset = offset / 100;

				bounds.Add(offset);
				var color = DeployLine(stop, new XmlName("stop-color"), PdfRgbColor.Black);
				colors.Add(color);
			}

			// Stops that do not reach 0 or 1 are padded by repeating the end colors. This keeps
			// the color flat beyond the outermost stops and makes the bounds span the whole
			// domain.
			if (bounds[0] > 0d)
			{
				bounds.Insert(0, 0d);
				colors.Insert(0, colors[0]);
			}

			if (bounds[bounds.Count - 1] < 1d)
			{
				bounds.Add(1d);
				colors.Add(colors[colors.Count - 1]);
			}

			if (bounds.Count == 2)
			{
				// exponential
				var exp = new PdfExponentialFunction()
				{
					Exponent = 1d,
					Domain = new double[] { 0d, 1d },
					C0 = colors[0].Components,
					C1 = colors[1].Components
				};

				func = exp;
			}
			else
			{
				// stitch
				var collator = new PdfStitchingFunction()
				{
					Domain = new double[] { 0d, 1d }
				};

				var encode = new List<double>();
				for (int n = 0; n < colors.Count - 1; n++)
				{
					var exp = new PdfExponentialFunction()
					{
						Exponent = 1d,
						Domain = new double[] { 0d, 1d },
						C0 = colors[n].Components,
						C1 = colors[n + 1].Components
					};

					collator.Functions.Add(exp);
					encode.Add(0d);
					encode.Add(1d);
				}

				collator.Encode = encode.ToArray();

				// A stitching function takes only the inner breakpoints. For example, stops at 0,
				// 0.3 and 1 give Bounds {0.3} with two sub-functions.
				bounds.RemoveAt(bounds.Count - 1);
				bounds.RemoveAt(0);
				collator.Bounds = bounds.ToArray();

				func = collator;
			}

			return func;
		}

		/// <summary>
		/// Builds the stroke pen and fill brush from inherited style values. The pen is null when
		/// there is no stroke color or the width is 0. The brush is null when fill is "none" or
		/// fill-opacity is 0.
		/// </summary>
		internal static void ListAspect(
			XmlNode logID, XmlName childWindow, XmlName optionsMap,
			PdfVisualRectangle fontInitialized,
			out PdfPen currentHandler, out PdfBrush logToken)
		{
			PdfColor outlinColor = null;
			string sc = DisableView(logID, childWindow);
			// A stroke value that is empty or not recognized resolves to the null default, so no
			// pen is made. A fill value of that kind falls back to black instead.
			if (sc.StartsWith("url"))
				outlinColor = DisconnectEditor(logID, childWindow, fontInitialized, null);
			else
				outlinColor = GenerateTemplate(sc, null);

			string sw = DisableView(logID, new XmlName("stroke-width"));
			double outlinewidth = 1;
			if (sw.Length > 0)
				outlinewidth = CloseDialog(sw, outlinewidth);

			string sl = DisableView(logID, new XmlName("stroke-linecap"));
			PdfLineCap linecap = PdfLineCap.Flat;
			if (sl.Length > 0)
				linecap = OrderContext(sl, linecap);

			string sj = DisableView(logID, new XmlName("stroke-linejoin"));
			PdfLineJoin linejoin = PdfLineJoin.Miter;
			if (sj.Length > 0)
				linejoin = FormatCondition(sj, linejoin);

			string so = DisableView(logID, new XmlName("stroke-dashoffset"));
			double dashoffset = 0;
			if (so.Length > 0)
				double.TryParse(so, NumberStyles.Float, CultureInfo.InvariantCulture, out dashoffset);

			string sa = DisableView(logID, new XmlName("stroke-dasharray"));
			double[] dasharray = null;
			if (sa.Length > 0)
			{
				List<double> arrayList = new List<double>(8);
				// Only commas separate the dash list. Entries that fail to parse are dropped
				// rather than being treated as zero.
				var array = sa.Split(',');
				double num = 0;
				for (int n = 0; n < array.Length; n++)
				{
					if (double.TryParse(array[n], NumberStyles.Float, CultureInfo.InvariantCulture, out num))
						arrayList.Add(num);
				}
				dasharray = arrayList.ToArray();
			}

			PdfColor fillColor = PdfRgbColor.Black;
			string fs = DisableView(logID, optionsMap);
			if (fs.StartsWith("url"))
				fillColor = DisconnectEditor(logID, optionsMap, fontInitialized, null);
			else
				fillColor = GenerateTemplate(fs, PdfRgbColor.Black);

			// no brush when opacity is zero
			string fso = DisableView(logID, new XmlName("fill-opacity"));
			double fillopacity = 1;
			if (fso.Length > 0)
				if (!double.TryParse(fso, NumberStyles.Float, CultureInfo.InvariantCulture, out fillopacity))
					fillopacity = 1;

			if (fillopacity == 0)
				fillColor = null;

			// Pattern colors need the pattern-specific brush and pen types. All other color spaces
			// use the plain types.
			logToken = fillColor != null ? (fillColor.ColorSpace.Type != PdfColorSpaceType.Pattern ? new PdfBrush(fillColor) : new PdfPatternBrush(fillColor as PdfPatternColor)) : null;
			currentHandler = (outlinColor != null && outlinewidth != 0) ? (outlinColor.ColorSpace.Type != PdfColorSpaceType.Pattern ? new PdfPen(outlinColor, outlinewidth) : new PdfPatternPen(outlinColor as PdfPatternColor, outlinewidth)) : null;

			if (currentHandler != null)
			{
				currentHandler.LineCap = linecap;
				currentHandler.LineJoin = linejoin;
				currentHandler.DashOffset = dashoffset;
				currentHandler.DashPattern = dasharray;
			}
		}

		internal static PdfLineCap OrderContext(string logID, PdfLineCap childWindow /* default */)
		{
			switch (logID)
			{
				case "butt":
					break;
				case "round":
					childWindow = PdfLineCap.Round;
					break;
				case "square":
					childWindow = PdfLineCap.Square;
					break;
			}

			return childWindow;
		}

		internal static PdfLineJoin FormatCondition(string logID, PdfLineJoin childWindow /* default */)
		{
			switch (logID)
			{
				case "miter":
					break;
				case "round":
					childWindow = PdfLineJoin.Round;
					break;
				case "bevel":
					childWindow = PdfLineJoin.Bevel;
					break;
			}

			return childWindow;
		}

		/// <summary>
		/// The default argument is ignored, and 0 is passed instead. So an unparsable width yields
		/// 0, and that suppresses the pen.
		/// </summary>
		internal static double CloseDialog(string logID, double childWindow)
		{ return CloseDialog(logID, 0d, out _); }

		/// <summary>
		/// Parses a length into points. A trailing '%' is stripped and reported through the out
		/// flag without scaling. For example, "2cm" gives about 56.69 and "1in" gives 72. The units
		/// px, pt and em are taken as 1:1.
		/// </summary>
		internal static double CloseDialog(string logID, double childWindow, out bool optionsMap)
		{
			optionsMap = false;
			var result = childWindow;
			var mul = 1d;
			logID = logID.Trim();

			if (logID.EndsWith("%")) // relative value in %
			{
				optionsMap = true;
				logID = logID.Substring(0, logID.Length - 1);
			}

			if (logID.EndsWith("cm"))
			{
				mul = 28.346456692913385d;
				logID = logID.Substring(0, logID.Length - 2);
			}
			else if (logID.EndsWith("mm"))
			{
				mul = 2.834645669291339d;
				logID = logID.Substring(0, logID.Length - 2);
			}
			else if (logID.EndsWith("in"))
			{
				mul = 72d;
				logID = logID.Substring(0, logID.Length - 2);
			}
			else if (logID.EndsWith("pt") || logID.EndsWith("px") || logID.EndsWith("em"))
				logID = logID.Substring(0, logID.Length - 2);

			// If parsing fails, TryParse writes 0 into the result and overwrites the default. The
			// result is therefore 0 and not the default.
			double.TryParse(logID, NumberStyles.Float, CultureInfo.InvariantCulture, out result);
			return result * mul;
		}

		internal static double SelectProcess(XmlNode logID, XmlName childWindow, double optionsMap)
		{ return SelectProcess(logID, childWindow, optionsMap, out _); }

		internal static double SelectProcess(XmlNode logID, XmlName childWindow, double optionsMap, out bool fontInitialized)
		{
			fontInitialized = false;

			var result = optionsMap;
			string fontSize = null;
			if (logID.Attributes.TryGetValue(childWindow, out fontSize))
				result = CloseDialog(fontSize, optionsMap, out fontInitialized);

			return result;
		}

		internal static PdfColor DeployLine(XmlNode logID, XmlName childWindow, PdfColor optionsMap /* default color */)
		{
			var result = optionsMap;
			string color = null;
			if (logID.Attributes.TryGetValue(childWindow, out color))
				result = GenerateTemplate(color, result);

			return result;
		}

		/// <summary>
		/// Parses a color. "none" gives null, an empty or unknown value gives the default, and hex,
		/// rgb() and named forms give RGB. Components outside 0 to 255 wrap when cast to byte.
		/// </summary>
		internal static PdfColor GenerateTemplate(string logID, PdfColor childWindow /* default value */)
		{
			var result = childWindow;

			logID = logID.Trim();
			if (logID == "none")
				result = null;
			else if (logID != "")
			{
				if (logID.StartsWith("#")) //#ff0000 or #f00
				{
					int r = 0, g = 0, b = 0;
					// A 7-character value uses two hex digits per channel. Any other length is
					// read as one digit per channel and then doubled. For example, "#f00" gives
					// f→15, then 15*16+15 = 255.
					var delta = (logID.Length == 7 ? 2 : 1);
					int.TryParse(logID.Substring(1, delta), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out r);
					int.TryParse(logID.Substring(1 + delta, delta), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out g);
					int.TryParse(logID.Substring(1 + 2 * delta, delta), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out b);

					if (delta == 1)
					{
						r = (r * 16) + r;
						g = (g * 16) + g;
						b = (b * 16) + b;
					}

					result = new PdfRgbColor((byte)r, (byte)g, (byte)b);
				}
				else if (logID.StartsWith("rgb")) //rgb(255,0,0)
				{
					logID = logID.Substring(3);
					logID = logID.Replace("(", "");
					logID = logID.Replace(")", "");
					var rgbArray = logID.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);

					if (rgbArray.Length == 3)
					{
						int r = 0, g = 0, b = 0;
						int.TryParse(rgbArray[0], NumberStyles.Integer, CultureInfo.InvariantCulture, out r);
						int.TryParse(rgbArray[1], NumberStyles.Integer, CultureInfo.InvariantCulture, out g);
						int.TryParse(rgbArray[2], NumberStyles.Integer, CultureInfo.InvariantCulture, out b);
						result = new PdfRgbColor((byte)r, (byte)g, (byte)b);
					}
				}
				else if (logID == "aliceblue") //F0F8FF
					result = new PdfRgbColor(240, 248, 255);
				else if (logID == "antiquewhite") //FAEBD7
					result = new PdfRgbColor(250, 235, 215);
				else if (logID == "aqua") //00FFFF
					result = new PdfRgbColor(0, 255, 255);
				else if (logID == "aquamarine") //7FFFD4
					result = new PdfRgbColor(127, 255, 212);
				else if (logID == "azure") //F0FFFF
					result = new PdfRgbColor(240, 255, 255);
				else if (logID == "beige") //F5F5DC
					result = new PdfRgbColor(245, 245, 220);
				else if (logID == "bisque") //FFE4C4
					result = new PdfRgbColor(255, 228, 196);
				else if (logID == "black") //000000
					result = new PdfRgbColor(0, 0, 0);
				else if (logID == "blanchedalmond") //FFEBCD
					result = new PdfRgbColor(255, 235, 205);
				else if (logID == "blue") //0000FF
					result = new PdfRgbColor(0, 0, 255);
				else if (logID == "blueviolet") //8A2BE2
					result = new PdfRgbColor(138, 43, 226);
				else if (logID == "brown") //A52A2A
					result = new PdfRgbColor(165, 42, 42);
				else if (logID == "burlywood") //DEB887
					result = new PdfRgbColor(222, 184, 135);
				else if (logID == "cadetblue") //5F9EA0
					result = new PdfRgbColor(95, 158, 160);
				else if (logID == "chartreuse") //7FFF00
					result = new PdfRgbColor(127, 255, 0);
				else if (logID == "chocolate") //D2691E
					result = new PdfRgbColor(210, 105, 30);
				else if (logID == "coral") //FF7F50
					result = new PdfRgbColor(255, 127, 80);
				else if (logID == "cornflowerblue") //6495ED
					result = new PdfRgbColor(100, 149, 237);
				else if (logID == "cornsilk") //FFF8DC
					result = new PdfRgbColor(255, 248, 220);
				else if (logID == "crimson") //DC143C
					result = new PdfRgbColor(220, 20, 60);
				else if (logID == "cyan") //00FFFF
					result = new PdfRgbColor(0, 255, 255);
				else if (logID == "darkblue") //00008B
					result = new PdfRgbColor(0, 0, 139);
				else if (logID == "darkcyan") //008B8B
					result = new PdfRgbColor(0, 139, 139);
				else if (logID == "darkgoldenrod") //B8860B
					result = new PdfRgbColor(184, 134, 11);
				else if (logID == "darkgray") //A9A9A9
					result = new PdfRgbColor(169, 169, 169);
				else if (logID == "darkgreen") //006400
					result = new PdfRgbColor(0, 100, 0);
				else if (logID == "darkgrey") //A9A9A9
					result = new PdfRgbColor(169, 169, 169);
				else if (logID == "darkkhaki") //BDB76B
					result = new PdfRgbColor(189, 183, 107);
				else if (logID == "darkmagenta") //8B008B
					result = new PdfRgbColor(139, 0, 139);
				else if (logID == "darkolivegreen") //556B2F
					result = new PdfRgbColor(85, 107, 47);
				else if (logID == "darkorange") //FF8C00
					result = new PdfRgbColor(255, 140, 0);
				else if (logID == "darkorchid") //9932CC
					result = new PdfRgbColor(153, 50, 204);
				else if (logID == "darkred") //8B0000
					result = new PdfRgbColor(139, 0, 0);
				else if (logID == "darksalmon") //E9967A
					result = new PdfRgbColor(233, 150, 122);
				else if (logID == "darkseagreen") //8FBC8F
					result = new PdfRgbColor(143, 188, 143);
				else if (logID == "darkslateblue") //483D8B
					result = new PdfRgbColor(72, 61, 139);
				else if (logID == "darkslategray") //2F4F4F
					result = new PdfRgbColor(47, 79, 79);
				else if (logID == "darkslategrey") //2F4F4F
					result = new PdfRgbColor(47, 79, 79);
				else if (logID == "darkturquoise") //00CED1
					result = new PdfRgbColor(0, 206, 209);
				else if (logID == "darkviolet") //9400D3
					result = new PdfRgbColor(148, 0, 211);
				else if (logID == "deeppink") //FF1493
					result = new PdfRgbColor(255, 20, 147);
				else if (logID == "deepskyblue") //00BFFF
					result = new PdfRgbColor(0, 191, 255);
				else if (logID == "dimgray") //696969
					result = new PdfRgbColor(105, 105, 105);
				else if (logID == "dimgrey") //696969
					result = new PdfRgbColor(105, 105, 105);
				else if (logID == "dodgerblue") //1E90FF
					result = new PdfRgbColor(30, 144, 255);
				else if (logID == "firebrick") //B22222
					result = new PdfRgbColor(178, 34, 34);
				else if (logID == "floralwhite") //FFFAF0
					result = new PdfRgbColor(255, 250, 240);
				else if (logID == "forestgreen") //228B22
					result = new PdfRgbColor(34, 139, 34);
				else if (logID == "fuchsia") //FF00FF
					result = new PdfRgbColor(255, 0, 255);
				else if (logID == "gainsboro") //DCDCDC
					result = new PdfRgbColor(220, 220, 220);
				else if (logID == "ghostwhite") //F8F8FF
					result = new PdfRgbColor(248, 248, 255);
				else if (logID == "gold") //FFD700
					result = new PdfRgbColor(255, 215, 0);
				else if (logID == "goldenrod") //DAA520
					result = new PdfRgbColor(218, 165, 32);
				else if (logID == "gray") //808080
					result = new PdfRgbColor(128, 128, 128);
				else if (logID == "green") //008000
					result = new PdfRgbColor(0, 128, 0);
				else if (logID == "greenyellow") //ADFF2F
					result = new PdfRgbColor(173, 255, 47);
				else if (logID == "grey") //808080
					result = new PdfRgbColor(128, 128, 128);
				else if (logID == "honeydew") //F0FFF0
					result = new PdfRgbColor(240, 255, 240);
				else if (logID == "hotpink") //FF69B4
					result = new PdfRgbColor(255, 105, 180);
				else if (logID == "indianred") //CD5C5C
					result = new PdfRgbColor(205, 92, 92);
				else if (logID == "indigo") //4B0082
					result = new PdfRgbColor(75, 0, 130);
				else if (logID == "ivory") //FFFFF0
					result = new PdfRgbColor(255, 255, 240);
				else if (logID == "khaki") //F0E68C
					result = new PdfRgbColor(240, 230, 140);
				else if (logID == "lavender") //E6E6FA
					result = new PdfRgbColor(230, 230, 250);
				else if (logID == "lavenderblush") //FFF0F5
					result = new PdfRgbColor(255, 240, 245);
				else if (logID == "lawngreen") //7CFC00
					result = new PdfRgbColor(124, 252, 0);
				else if (logID == "lemonchiffon") //FFFACD
					result = new PdfRgbColor(255, 250, 205);
				else if (logID == "lightblue") //ADD8E6
					result = new PdfRgbColor(173, 216, 230);
				else if (logID == "lightcoral") //F08080
					result = new PdfRgbColor(240, 128, 128);
				else if (logID == "lightcyan") //E0FFFF
					result = new PdfRgbColor(224, 255, 255);
				else if (logID == "lightgoldenrodyellow") //FAFAD2
					result = new PdfRgbColor(250, 250, 210);
				else if (logID == "lightgray") //D3D3D3
					result = new PdfRgbColor(211, 211, 211);
				else if (logID == "lightgreen") //90EE90
					result = new PdfRgbColor(144, 238, 144);
				else if (logID == "lightgrey") //D3D3D3
					result = new PdfRgbColor(211, 211, 211);
				else if (logID == "lightpink") //FFB6C1
					result = new PdfRgbColor(255, 182, 193);
				else if (logID == "lightsalmon") //FFA07A
					result = new PdfRgbColor(255, 160, 122);
				else if (logID == "lightseagreen") //20B2AA
					result = new PdfRgbColor(32, 178, 170);
				else if (logID == "lightskyblue") //87CEFA
					result = new PdfRgbColor(135, 206, 250);
				else if (logID == "lightslategray") //778899
					result = new PdfRgbColor(119, 136, 153);
				else if (logID == "lightslategrey") //778899
					result = new PdfRgbColor(119, 136, 153);
				else if (logID == "lightsteelblue") //B0C4DE
					result = new PdfRgbColor(176, 196, 222);
				else if (logID == "lightyellow") //FFFFE0
					result = new PdfRgbColor(255, 255, 224);
				else if (logID == "lime") //00FF00
					result = new PdfRgbColor(0, 255, 0);
				else if (logID == "limegreen") //32CD32
					result = new PdfRgbColor(50, 205, 50);
				else if (logID == "linen") //FAF0E6
					result = new PdfRgbColor(250, 240, 230);
				else if (logID == "magenta") //FF00FF
					result = new PdfRgbColor(255, 0, 255);
				else if (logID == "maroon") //800000
					result = new PdfRgbColor(128, 0, 0);
				else if (logID == "mediumaquamarine") //66CDAA
					result = new PdfRgbColor(102, 205, 170);
				else if (logID == "mediumblue") //0000CD
					result = new PdfRgbColor(0, 0, 205);
				else if (logID == "mediumorchid") //BA55D3
					result = new PdfRgbColor(186, 85, 211);
				else if (logID == "mediumpurple") //9370DB
					result = new PdfRgbColor(147, 112, 219);
				else if (logID == "mediumseagreen") //3CB371
					result = new PdfRgbColor(60, 179, 113);
				else if (logID == "mediumslateblue") //7B68EE
					result = new PdfRgbColor(123, 104, 238);
				else if (logID == "mediumspringgreen") //00FA9A
					result = new PdfRgbColor(0, 250, 154);
				else if (logID == "mediumturquoise") //48D1CC
					result = new PdfRgbColor(72, 209, 204);
				else if (logID == "mediumvioletred") //C71585
					result = new PdfRgbColor(199, 21, 133);
				else if (logID == "midnightblue") //191970
					result = new PdfRgbColor(25, 25, 112);
				else if (logID == "mintcream") //F5FFFA
					result = new PdfRgbColor(245, 255, 250);
				else if (logID == "mistyrose") //FFE4E1
					result = new PdfRgbColor(255, 228, 225);
				else if (logID == "moccasin") //FFE4B5
					result = new PdfRgbColor(255, 228, 181);
				else if (logID == "navajowhite") //FFDEAD
					result = new PdfRgbColor(255, 222, 173);
				else if (logID == "navy") //000080
					result = new PdfRgbColor(0, 0, 128);
				else if (logID == "oldlace") //FDF5E6
					result = new PdfRgbColor(253, 245, 230);
				else if (logID == "olive") //808000
					result = new PdfRgbColor(128, 128, 0);
				else if (logID == "olivedrab") //6B8E23
					result = new PdfRgbColor(107, 142, 35);
				else if (logID == "orange") //FFA500
					result = new PdfRgbColor(255, 165, 0);
				else if (logID == "orangered") //FF4500
					result = new PdfRgbColor(255, 69, 0);
				else if (logID == "orchid") //DA70D6
					result = new PdfRgbColor(218, 112, 214);
				else if (logID == "palegoldenrod") //EEE8AA
					result = new PdfRgbColor(238, 232, 170);
				else if (logID == "palegreen") //98FB98
					result = new PdfRgbColor(152, 251, 152);
				else if (logID == "paleturquoise") //AFEEEE
					result = new PdfRgbColor(175, 238, 238);
				else if (logID == "palevioletred") //DB7093
					result = new PdfRgbColor(219, 112, 147);
				else if (logID == "papayawhip") //FFEFD5
					result = new PdfRgbColor(255, 239, 213);
				else if (logID == "peachpuff") //FFDAB9
					result = new PdfRgbColor(255, 218, 185);
				else if (logID == "peru") //CD853F
					result = new PdfRgbColor(205, 133, 63);
				else if (logID == "pink") //FFC0CB
					result = new PdfRgbColor(255, 192, 203);
				else if (logID == "plum") //DDA0DD
					result = new PdfRgbColor(221, 160, 221);
				else if (logID == "powderblue") //B0E0E6
					result = new PdfRgbColor(176, 224, 230);
				else if (logID == "purple") //800080
					result = new PdfRgbColor(128, 0, 128);
				else if (logID == "red") //FF0000
					result = new PdfRgbColor(255, 0, 0);
				else if (logID == "rosybrown") //BC8F8F
					result = new PdfRgbColor(188, 143, 143);
				else if (logID == "royalblue") //4169E1
					result = new PdfRgbColor(65, 105, 225);
				else if (logID == "saddlebrown") //8B4513
					result = new PdfRgbColor(139, 69, 19);
				else if (logID == "salmon") //FA8072
					result = new PdfRgbColor(250, 128, 114);
				else if (logID == "sandybrown") //F4A460
					result = new PdfRgbColor(244, 164, 96);
				else if (logID == "seagreen") //2E8B57
					result = new PdfRgbColor(46, 139, 87);
				else if (logID == "seashell") //FFF5EE
					result = new PdfRgbColor(255, 245, 238);
				else if (logID == "sienna") //A0522D
					result = new PdfRgbColor(160, 82, 45);
				else if (logID == "silver") //C0C0C0
					result = new PdfRgbColor(192, 192, 192);
				else if (logID == "skyblue") //87CEEB
					result = new PdfRgbColor(135, 206, 235);
				else if (logID == "slateblue") //6A5ACD
					result = new PdfRgbColor(106, 90, 205);
				else if (logID == "slategray") //708090
					result = new PdfRgbColor(112, 128, 144);
				else if (logID == "slategrey") //708090
					result = new PdfRgbColor(112, 128, 144);
				else if (logID == "snow") //FFFAFA
					result = new PdfRgbColor(255, 250, 250);
				else if (logID == "springgreen") //00FF7F
					result = new PdfRgbColor(0, 255, 127);
				else if (logID == "steelblue") //4682B4
					result = new PdfRgbColor(70, 130, 180);
				else if (logID == "tan") //D2B48C
					result = new PdfRgbColor(210, 180, 140);
				else if (logID == "teal") //008080
					result = new PdfRgbColor(0, 128, 128);
				else if (logID == "thistle") //D8BFD8
					result = new PdfRgbColor(216, 191, 216);
				else if (logID == "tomato") //FF6347
					result = new PdfRgbColor(255, 99, 71);
				else if (logID == "turquoise") //40E0D0
					result = new PdfRgbColor(64, 224, 208);
				else if (logID == "violet") //EE82EE
					result = new PdfRgbColor(238, 130, 238);
				else if (logID == "wheat") //F5DEB3
					result = new PdfRgbColor(245, 222, 179);
				else if (logID == "white") //FFFFFF
					result = new PdfRgbColor(255, 255, 255);
				else if (logID == "whitesmoke") //F5F5F5
					result = new PdfRgbColor(245, 245, 245);
				else if (logID == "yellow") //FFFF00
					result = new PdfRgbColor(255, 255, 0);
				else if (logID == "yellowgreen") //9ACD32
					result = new PdfRgbColor(154, 205, 50);
			}

			return result;
		}

		/// <summary>
		/// Parses "a:b; c:d" into a dictionary, with later duplicate names winning. Each non-empty
		/// segment must contain a ':', or indexing the value throws.
		/// </summary>
		internal static Dictionary<string, string> ToggleImage(string logID)
		{
			var restore = new Dictionary<string, string>();
			var optionsList = logID.Split(';');

			var name = "";
			for (int n = 0; n < optionsList.Length; n++)
			{
				var valArray = optionsList[n].Split(':');

				name = valArray[0].Trim();
				if (name != "")
					restore[name] = valArray[1].Trim();
			}

			return restore;
		}

		/// <summary>
		/// Folds the sequence of transform functions into one matrix. It returns null only when the
		/// attribute is missing. Unknown function names are skipped.
		/// </summary>
		internal static PdfMatrix ClearPartition(XmlNode logID, XmlName childWindow)
		{
			PdfMatrix result = null;

			string transformAttr = null;
			if (logID.Attributes.TryGetValue(childWindow, out transformAttr))
			{
				result = new PdfMatrix();

				// Splitting on parentheses alternates names and argument lists. For example,
				// "translate(5,6) scale(2)" gives pairs of name and arguments.
				var list1 = transformAttr.Split(new char[] { '(', ')' }, StringSplitOptions.RemoveEmptyEntries);
				for (int n = 0; n < list1.Length - 1; n += 2)
				{
					var name = list1[n].Trim();
					if (name == "translate")
					{
						var list2 = list1[n + 1].Trim().Split(new char[] { ' ', ',' }, StringSplitOptions.RemoveEmptyEntries);
						double tx = 0;
						double.TryParse(list2[0], NumberStyles.Float, CultureInfo.InvariantCulture, out tx);

						double ty = 0;
						if (list2.Length > 1)
							double.TryParse(list2[1], NumberStyles.Float, CultureInfo.InvariantCulture, out ty);

						result.Translate(tx, ty);
					}
					else if (name == "rotate")
					{
						double angle = 0;
						double.TryParse(list1[n + 1].Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out angle);
						result.Rotate(angle);
					}
					else if (name == "scale")
					{
						var list2 = list1[n + 1].Trim().Split(new char[] { ' ', ',' }, StringSplitOptions.RemoveEmptyEntries);
						double sx = 0;
						double.TryParse(list2[0], NumberStyles.Float, CultureInfo.InvariantCulture, out sx);

						// With a single argument, scale is uniform. For example, scale(2) gives sx
						// = sy = 2.
						double sy = sx;
						if (list2.Length > 1)
							double.TryParse(list2[1], NumberStyles.Float, CultureInfo.InvariantCulture, out sy);

						result.Scale(sx, sy);
					}
					else if (name == "matrix")
					{
						var values = list1[n + 1].Trim().Split(new char[] { ' ', ',' }, StringSplitOptions.RemoveEmptyEntries);

						double m0 = 0;
						double.TryParse(values[0], NumberStyles.Float, CultureInfo.InvariantCulture, out m0);

						double m1 = 0;
						double.TryParse(values[1], NumberStyles.Float, CultureInfo.InvariantCulture, out m1);

						double m2 = 0;
						double.TryParse(values[2], NumberStyles.Float, CultureInfo.InvariantCulture, out m2);

						double m3 = 0;
						double.TryParse(values[3], NumberStyles.Float, CultureInfo.InvariantCulture, out m3);

						double m4 = 0;
						double.TryParse(values[4], NumberStyles.Float, CultureInfo.InvariantCulture, out m4);

						double m5 = 0;
						double.TryParse(values[5], NumberStyles.Float, CultureInfo.InvariantCulture, out m5);

						result.Multiply(new PdfMatrix(m0, m1, m2, m3, m4, m5));
					}
				}
			}

			return result;
		}

		/// <summary>
		/// Resolves a style property. At each level, starting at the node and moving toward the
		/// root, the precedence is: attribute, then inline style, then class rule, then element
		/// rule. The first level that defines the property wins. The result is "" when nothing
		/// defines it.
		/// </summary>
		internal static string DisableView(XmlNode logID, XmlName childWindow)
		{
			var result = "";
			var lookup = new Dictionary<string, string>();
			var className = new XmlName("class");

			for (var node = logID; node != null; node = node.ParentNode)
			{
				// A failed TryGetValue sets the result to null, and the check at the end of the
				// method turns that back into "".
				if (node.Attributes.TryGetValue(childWindow, out result))
					lookup[childWindow.Value] = result;

				var style = node.Style;
				if (style != null)
				{
					foreach (var s in style)
					{
						// Entries already found at this level, or from a lower level, take
						// precedence. Only missing keys are filled in.
						if (!lookup.ContainsKey(s.Key))
							lookup[s.Key] = s.Value;
					}
				}

				if (node.Document.Css != null)
				{
					string cssClass = null;
					if (node.Attributes.TryGetValue(className, out cssClass))
					{
						if (node.Document.Css.ContainsKey("." + cssClass))
						{
							var stylesheet = node.Document.Css["." + cssClass];
							foreach (var s in stylesheet)
							{
								if (!lookup.ContainsKey(s.Key))
									lookup[s.Key] = s.Value;
							}
						}
					}

					if (node.Document.Css.ContainsKey(node.Name.Value))
					{
						var stylesheet = node.Document.Css[node.Name.Value];
						foreach (var s in stylesheet)
						{
							if (!lookup.ContainsKey(s.Key))
								lookup[s.Key] = s.Value;
						}
					}
				}

				if (lookup.TryGetValue(childWindow.Value, out result))
					break;
			}

			if (result == null)
				result = "";

			return result;
		}

		/// <summary>
		/// Converts an endpoint-form elliptical arc to center form. Returns {rx, ry, centerX,
		/// centerY, startAngle, extent}, with both angles in degrees and the radii as absolute
		/// values, possibly enlarged.
		/// </summary>
		internal static double[] ViewDirectory(PdfPoint logID, PdfPoint childWindow, double optionsMap, double fontInitialized, double currentHandler, bool logToken, bool keywordsCount)
		{
			var array = new double[6];

			double x1 = logID.X;
			double y1 = logID.Y;
			double x2 = childWindow.X;
			double y2 = childWindow.Y;

			var x1d = (x1 - x2) / 2d;
			var y1d = (y1 - y2) / 2d;

			var angle = currentHandler * System.Math.PI / 180d;
			var cosAngle = System.Math.Cos(angle);
			var sinAngle = System.Math.Sin(angle);
			var x1_ = cosAngle * (x1d) + sinAngle * (y1d);
			var y1_ = -sinAngle * (x1d) + cosAngle * (y1d);

			optionsMap = System.Math.Abs(optionsMap);
			fontInitialized = System.Math.Abs(fontInitialized);

			var rx_ = optionsMap * optionsMap;
			var ry_ = fontInitialized * fontInitialized;
			var x1d_ = x1_ * x1_;
			var y1d_ = y1_ * y1_;

			// If this sum exceeds 1, no ellipse with the given radii can pass through both
			// endpoints. Both radii are then scaled by sqrt(pp), which gives the smallest ellipse
			// that fits. For example, pp = 4 doubles both radii.
			var pp = x1d_ / rx_ + y1d_ / ry_;

			if (pp > 1)
			{
				optionsMap = System.Math.Sqrt(pp) * optionsMap;
				fontInitialized = System.Math.Sqrt(pp) * fontInitialized;
				rx_ = optionsMap * optionsMap;
				ry_ = fontInitialized * fontInitialized;
			}

			// The center lies on the side selected by the two flags. When the two flags are equal
			// the root is negated, and when they differ it is kept positive.
			var mul = logToken == keywordsCount ? -1 : 1;

			double cx = (rx_ * ry_ - rx_ * y1d_ - ry_ * x1d_) / (rx_ * y1d_ + ry_ * x1d_);
			// After the radii are scaled up the numerator can come out slightly negative through
			// rounding. It is clamped to zero so Sqrt never returns NaN.
			cx = cx < 0d ? 0d : cx;
			var cd = mul * System.Math.Sqrt(cx);

			var cxd = cd * (optionsMap * y1_ / fontInitialized);
			var cyd = cd * -(fontInitialized * x1_ / optionsMap);

			double xc = (x1 + x2) / 2d;
			double yc = (y1 + y2) / 2d;

			var cx_ = xc + (cosAngle * cxd - sinAngle * cyd);
			var cy_ = yc + (sinAngle * cxd + cosAngle * cyd);

			var x = x1_ - cxd;
			var y = y1_ - cyd;
			var xd = -x1_ - cxd;
			var yd = -y1_ - cyd;

			var p_ = System.Math.Sqrt(x * x + y * y);
			var acos_ = x;
			mul = y < 0d ? -1 : 1;

			double startAngle = mul * System.Math.Acos(acos_ / p_);

			startAngle = startAngle * 180d / System.Math.PI;

			p_ = System.Math.Sqrt((x * x + y * y) * (xd * xd + yd * yd));
			acos_ = x * xd + y * yd;
			// The sign of the cross product gives the turning direction from the start vector to
			// the end vector, so it becomes the sign of the extent.
			mul = x * yd - y * xd < 0d ? -1 : 1;

			double angularExtent = mul * System.Math.Acos(acos_ / p_);

			angularExtent = angularExtent * 180d / System.Math.PI;

			// A false sweep flag forces a negative extent and a true flag forces a positive one.
			// For example, +90 with sweep false becomes -270.
			if (!keywordsCount && angularExtent > 0d)
				angularExtent -= 360d;

			if (keywordsCount && angularExtent < 0d)
				angularExtent += 360d;

			// Both angles are folded into the range (-360, 360), and the % operator keeps the sign
			// of the left operand.
			angularExtent = angularExtent % 360d;
			startAngle = startAngle % 360d;

			array[0] = optionsMap;
			array[1] = fontInitialized;
			array[2] = cx_;
			array[3] = cy_;
			array[4] = startAngle;
			array[5] = angularExtent;

			return array;
		}
	}
}
