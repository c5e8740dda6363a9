/*
 * Presents a line annotation whose state lives entirely in the annotation's COS dictionary: its
 * properties read and write the /IC, /C, /BS, /LE, /L and /Rect entries, and the setters call
 * CreateAppearance to rebuild the drawing. CreateAppearance produces a Form XObject stream in this
 * order: optional opacity state, a rotation fix-up, colors and width, the terminal symbols, and
 * finally the line itself. FindCoords and ProcessTerminalTypeCoords pick how each end is drawn;
 * DrawArrowTerminal and DrawCircleTerminal write a symbol and return the point where the line
 * should meet it. Public points go through PageHelper between page and visual coordinates. Changes
 * to width or points recompute /Rect as the line's bounds padded by five line widths.
 */
using System;
using System.Linq;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Annotations
{
  /// <summary>
  /// Represents a line annotation.
  /// </summary>
  public class PdfLineAnnotation : PdfMarkupAnnotation
  {
    /// <summary>
    /// Initializes a new instance of PdfLineAnnotation object.
    /// </summary>
    public PdfLineAnnotation() : base()
    {
      // Color, Rect and line entries are written before CreateAppearance because it reads all of
      // them. The defaults give a red RGB line from (0,0) to (1,1), so a new annotation has an
      // appearance immediately.
      CosDict[PdfNames.Subtype] = PdfNames.Line;

      CosDict[PdfNames.C] = new PdfCosArray(new double[] { 1.0, 0.0, 0.0 });
      CosDict[PdfNames.Rect] = new PdfCosArray(new double[] { 0.0, 0.0, 1.0, 1.0 });
      CosDict[PdfNames.L] = new PdfCosArray(new double[] { 0.0, 0.0, 1.0, 1.0 });

      annotationType = PdfAnnotationType.Line;

      CreateAppearance();
    }

    /// <summary>
    /// Initializes a new instance of the PdfLineAnnotation object from the associated annotation dictionary.
    /// </summary>
    /// <param name="annotationDictionary">The PdfCosDictionary that represents the annotation dictionary corresponding to this instance.</param>
    internal PdfLineAnnotation(PdfCosDictionary annotationDictionary) : base(annotationDictionary)
    {
      // Unlike the public constructor, this one does not call CreateAppearance, so any /AP already
      // in the loaded dictionary is left as found.
      annotationType = PdfAnnotationType.Line;
    }

    /// <summary>
    /// Gets or sets interior color of the annotation.
    /// </summary>
    public PdfColor InteriorColor
    {
      get
      {
        PdfColor interiorColor = null;

        PdfCosArray colorArray = CosDict[PdfNames.IC] as PdfCosArray;
        if (colorArray != null)
        {
          // The array length selects the color model: 1 gives gray, 3 gives RGB, 4 gives CMYK, and
          // any other length leaves the result null.
          double[] cosPoints = colorArray.ReadArrayData();
          switch (cosPoints.Length)
          {
            case 1:
              interiorColor = new PdfGrayColor(cosPoints[0]);
              break;
            case 3:
              // RGB components from 0..1 are scaled to bytes with rounding, for example 0.5 gives
              // 255 * 0.5 + 0.5 = 128.0, cast to 128.
              interiorColor = new PdfRgbColor((byte)(255 * cosPoints[0] + 0.5), (byte)(255 * cosPoints[1] + 0.5), (byte)(255 * cosPoints[2] + 0.5));
              break;
            case 4:
              interiorColor = new PdfCmykColor(cosPoints[0], cosPoints[1], cosPoints[2], cosPoints[3]);
              break;
          }
        }

        return interiorColor;
      }

      set
      {
        // The new value is compared with the color rebuilt from /IC, and when the != test is false
        // nothing is written and the appearance is not rebuilt.
        if (InteriorColor != value)
        {
          if (value != null)
          {
            // Only gray, RGB and CMYK are accepted because the getter can only rebuild those from
            // component counts 1, 3 and 4. Other spaces throw before /IC is touched.
            if (value.ColorSpace.Type != PdfColorSpaceType.Gray && value.ColorSpace.Type != PdfColorSpaceType.Rgb && value.ColorSpace.Type != PdfColorSpaceType.Cmyk)
            {
              throw new ArgumentOutOfRangeException("InteriorColor", "InteriorColor must be Gray, RGB or CMYK.");
            }

            double[] values = value.Components;
            CosDict[PdfNames.IC] = new PdfCosArray(values);
          }
          else
          {
            // With /IC set to null the getter returns null and CreateAppearance writes no fill
            // color, so the paint operator loses its fill part.
            CosDict[PdfNames.IC] = null;
          }

          CreateAppearance();
        }
      }
    }

    /// <summary>
    /// Gets or sets line color of the annotation.
    /// </summary>
    public PdfColor LineColor
    {
      get
      {
        PdfColor lineColor = null;

        PdfCosArray colorArray = CosDict[PdfNames.C] as PdfCosArray;
        if (colorArray != null)
        {
          double[] cosPoints = colorArray.ReadArrayData();
          switch (cosPoints.Length)
          {
            case 1:
              lineColor = new PdfGrayColor(cosPoints[0]);
              break;
            case 3:
              lineColor = new PdfRgbColor((byte)(255 * cosPoints[0] + 0.5), (byte)(255 * cosPoints[1] + 0.5), (byte)(255 * cosPoints[2] + 0.5));
              break;
            case 4:
              lineColor = new PdfCmykColor(cosPoints[0], cosPoints[1], cosPoints[2], cosPoints[3]);
              break;
          }
        }

        return lineColor;
      }

      set
      {
        // This setter has no change test, so every assignment, even of the current color, rewrites
        // /C and rebuilds the appearance.
        if (value != null)
        {
          if (value.ColorSpace.Type != PdfColorSpaceType.Gray && value.ColorSpace.Type != PdfColorSpaceType.Rgb && value.ColorSpace.Type != PdfColorSpaceType.Cmyk)
          {
            throw new ArgumentOutOfRangeException("LineColor", "LineColor must be Gray, RGB or CMYK.");
          }

          double[] values = value.Components;
          CosDict[PdfNames.C] = new PdfCosArray(values);
        }
        else
        {
          // A null line color makes CreateAppearance skip the stroke color and the stroke part of
          // the paint operator.
          CosDict[PdfNames.C] = null;
        }

        CreateAppearance();
      }
    }

    /// <summary>
    /// Gets or sets line width.
    /// </summary>
    public double LineWidth
    {
      get
      {
        // A width of 1.0 is reported when /BS is missing, or when it has no /W, through the
        // default passed to GetKeyValueAsNumber.
        double borderWidth = 1.0;
        PdfCosDictionary borderStyleDictionary = CosDict[PdfNames.BS] as PdfCosDictionary;
        if (borderStyleDictionary != null)
        {
          borderWidth = borderStyleDictionary.GetKeyValueAsNumber("/W", 1.0);
        }

        return borderWidth;
      }

      set
      {
        // Zero is allowed. With width 0 CreateAppearance writes no "w" operator and no stroke, and
        // the arrow and circle sizes become zero.
        if (value < 0)
        {
          throw new ArgumentOutOfRangeException("BorderWidth");
        }

        if (value != LineWidth)
        {
          PdfCosDictionary borderStyleDictionary = CosDict[PdfNames.BS] as PdfCosDictionary;
          if (borderStyleDictionary == null)
          {
            borderStyleDictionary = new PdfCosDictionary();
            CosDict[PdfNames.BS] = borderStyleDictionary;
            borderStyleDictionary[PdfNames.S] = PdfNames.S; // solid line style.
          }
          borderStyleDictionary[PdfNames.W] = new PdfCosNumber(value);

          // Rect is recomputed only when /L holds exactly four numbers. For example L
          // (10,20)-(110,60) with width 2 gives Rect [0, 10, 120, 70].
          PdfCosArray linePoints = CosDict[PdfNames.L] as PdfCosArray;
          if (linePoints != null && linePoints.Length == 4)
          {
            double x1 = linePoints.GetElementAsNumber(0);
            double y1 = linePoints.GetElementAsNumber(1);
            double x2 = linePoints.GetElementAsNumber(2);
            double y2 = linePoints.GetElementAsNumber(3);
            // The width is read back through LineWidth after /W was written just above, so the
            // padding uses the stored value.
            double borderWidth = LineWidth;

            CosDict[PdfNames.Rect] = new PdfCosArray(new double[] { Math.Min(x1, x2) - 5 * borderWidth, Math.Min(y1, y2) - 5 * borderWidth, Math.Max(x1, x2) + 5 * borderWidth, Math.Max(y1, y2) + 5 * borderWidth });
          }

          CreateAppearance();
        }
      }
    }

    /// <summary>
    /// Gets or sets start line symbol type.
    /// </summary>
    public PdfLineEndSymbol StartLineSymbol
    {
      get
      {
        PdfLineEndSymbol symbolType = PdfLineEndSymbol.None;

        // /LE holds two names, and index 0 is the start symbol. A name outside the four cases
        // reads as None.
        PdfCosArray endingStyles = CosDict.GetKeyValueAsArray("/LE", null);
        if (endingStyles != null)
        {
          PdfCosName startSymbol = endingStyles[0] as PdfCosName;
          switch (startSymbol.Value)
          {
            case "/None":
              symbolType = PdfLineEndSymbol.None;
              break;
            case "/Circle":
              symbolType = PdfLineEndSymbol.Circle;
              break;
            case "/ClosedArrow":
              symbolType = PdfLineEndSymbol.ClosedArrow;
              break;
            case "/OpenArrow":
              symbolType = PdfLineEndSymbol.OpenArrow;
              break;
          }
        }

        return symbolType;
      }

      set
      {
        if (value != StartLineSymbol)
        {
          // A missing /LE is created with both entries /None so that setting one end leaves the
          // other end without a symbol.
          PdfCosArray endingStyles = CosDict[PdfNames.LE] as PdfCosArray;
          if (endingStyles == null)
          {
            endingStyles = new PdfCosArray();
            endingStyles.Add(new PdfCosName("/None"));
            endingStyles.Add(new PdfCosName("/None"));
            CosDict[PdfNames.LE] = endingStyles;
          }
          // The stored name is the enum member's name with a leading slash, for example
          // ClosedArrow becomes "/ClosedArrow", which matches the getter's cases.
          endingStyles[0] = new PdfCosName("/" + value.ToString());
          CreateAppearance();
        }
      }
    }

    /// <summary>
    /// Gets or sets end line symbol type.
    /// </summary>
    public PdfLineEndSymbol EndLineSymbol
    {
      get
      {
        PdfLineEndSymbol symbolType = PdfLineEndSymbol.None;

        PdfCosArray endingStyles = CosDict.GetKeyValueAsArray("/LE", null);
        if (endingStyles != null)
        {
          // Index 1 of /LE is the end symbol; the rest mirrors StartLineSymbol.
          PdfCosName startSymbol = endingStyles[1] as PdfCosName;
          switch (startSymbol.Value)
          {
            case "/None":
              symbolType = PdfLineEndSymbol.None;
              break;
            case "/Circle":
              symbolType = PdfLineEndSymbol.Circle;
              break;
            case "/ClosedArrow":
              symbolType = PdfLineEndSymbol.ClosedArrow;
              break;
            case "/OpenArrow":
              symbolType = PdfLineEndSymbol.OpenArrow;
              break;
          }
        }

        return symbolType;
      }

      set
      {
        if (value != EndLineSymbol)
        {
          PdfCosArray endingStyles = CosDict[PdfNames.LE] as PdfCosArray;
          if (endingStyles == null)
          {
            endingStyles = new PdfCosArray();
            endingStyles.Add(new PdfCosName("/None"));
            endingStyles.Add(new PdfCosName("/None"));
            CosDict[PdfNames.LE] = endingStyles;
          }
          endingStyles[1] = new PdfCosName("/" + value.ToString());
          CreateAppearance();
        }
      }
    }

    /// <summary>
    /// Gets or sets visual rectangle of the annotation.
    /// </summary>
    public override PdfVisualRectangle VisualRectangle
    {
      get
      {
        return base.VisualRectangle;
      }

      set
      {
        // Setting it always throws, because /Rect is derived from the line points and width in the
        // point and width setters.
        throw new InvalidOperationException("VisualRectangle property cannot be set for line annotations, use the StartPoint / EndPoint properties instead.");
      }
    }

    /// <summary>
    /// Gets or sets start point of the line.
    /// </summary>
    public PdfPoint StartPoint
    {
      get
      {
        PdfPoint startPoint = null;

        // The getter returns null unless /L has exactly four entries. On a page the point is
        // converted to visual coordinates, otherwise the raw /L values are returned.
        PdfCosArray linePoints = CosDict[PdfNames.L] as PdfCosArray;
        if (linePoints != null && linePoints.Length == 4)
        {
          startPoint = new PdfPoint();
          startPoint.X = linePoints.GetElementAsNumber(0);
          startPoint.Y = linePoints.GetElementAsNumber(1);

          if (Page != null) { startPoint = PageHelper.PageToVisual(startPoint, Page); }
        }

        return startPoint;
      }

      set
      {
        // A page is required because the incoming visual point must be converted to page
        // coordinates before it can be stored in /L.
        if (Page == null) { throw new ArgumentException("The annotation must be added to a page before setting the StartPoint property."); }
        if (value == null) { throw new ArgumentNullException("StartPoint"); }

        // If /L is absent or not four entries long, the code falls back to a (0,0)-(1,1) array, so
        // the opposite corner used for Rect is then (1,1).
        PdfCosArray baseLinePoints = CosDict[PdfNames.L] as PdfCosArray;
        if (baseLinePoints == null || baseLinePoints.Length != 4)
        {
          baseLinePoints = new PdfCosArray();
          baseLinePoints.Add(new PdfCosNumber(0));
          baseLinePoints.Add(new PdfCosNumber(0));
          baseLinePoints.Add(new PdfCosNumber(1));
          baseLinePoints.Add(new PdfCosNumber(1));
        }

        value = PageHelper.VisualToPage(value, Page);
        baseLinePoints[0] = new PdfCosNumber(value.X);
        baseLinePoints[1] = new PdfCosNumber(value.Y);

        // Rect spans the new start and the existing end, padded by five line widths on every side,
        // the same rule the LineWidth setter uses.
        double oldX2 = baseLinePoints.GetElementAsNumber(2);
        double oldY2 = baseLinePoints.GetElementAsNumber(3);
        double borderWidth = LineWidth;
        CosDict[PdfNames.Rect] = new PdfCosArray(new double[] { Math.Min(value.X, oldX2) - 5 * borderWidth, Math.Min(value.Y, oldY2) - 5 * borderWidth,  Math.Max(value.X, oldX2) + 5 * borderWidth,  Math.Max(value.Y, oldY2) + 5 * borderWidth });

        CreateAppearance();
      }
    }

    /// <summary>
    /// Gets or sets end point of the line.
    /// </summary>
    public PdfPoint EndPoint
    {
      get
      {
        PdfPoint endPoint = null;

        PdfCosArray linePoints = CosDict[PdfNames.L] as PdfCosArray;
        if (linePoints != null && linePoints.Length == 4)
        {
          endPoint = new PdfPoint();
          endPoint.X = linePoints.GetElementAsNumber(2);
          endPoint.Y = linePoints.GetElementAsNumber(3);

          if (Page != null) { endPoint = PageHelper.PageToVisual(endPoint, Page); }
        }

        return endPoint;
      }

      set
      {
        if (Page == null) { throw new ArgumentException("The annotation must be added to a page before setting the EndPoint property."); }
        if (value == null) { throw new ArgumentNullException("EndPoint"); }

        PdfCosArray baseLinePoints = CosDict[PdfNames.L] as PdfCosArray;
        if (baseLinePoints == null || baseLinePoints.Length != 4)
        {
          baseLinePoints = new PdfCosArray();
          baseLinePoints.Add(new PdfCosNumber(0));
          baseLinePoints.Add(new PdfCosNumber(0));
          baseLinePoints.Add(new PdfCosNumber(1));
          baseLinePoints.Add(new PdfCosNumber(1));
        }

        // Mirrors StartPoint: the converted point fills /L indexes 2 and 3, and the start point at
        // indexes 0 and 1 supplies the other corner of Rect.
        value = PageHelper.VisualToPage(value, Page);
        baseLinePoints[2] = new PdfCosNumber(value.X);
        baseLinePoints[3] = new PdfCosNumber(value.Y);

        double oldX1 = baseLinePoints.GetElementAsNumber(0);
        double oldY1 = baseLinePoints.GetElementAsNumber(1);
        double borderWidth = LineWidth;
        CosDict[PdfNames.Rect] = new PdfCosArray(new double[] { Math.Min(value.X, oldX1) - 5 * borderWidth, Math.Min(value.Y, oldY1) - 5 * borderWidth, Math.Max(value.X, oldX1) + 5 * borderWidth, Math.Max(value.Y, oldY1) + 5 * borderWidth });

        CreateAppearance();
      }
    }

    /// <summary>
    /// Each call builds a fresh stream and replaces /AP. The terminal subpaths and the line are
    /// written into one path, which the single operator at the end paints.
    /// </summary>
    internal override void CreateAppearance()
    {
      PdfCosStream appearanceStream = new PdfCosStream();
      appearanceStream[PdfNames.Type] = PdfNames.XObject;
      appearanceStream[PdfNames.Subtype] = PdfNames.Form;
      appearanceStream[PdfNames.FormType] = new PdfCosNumber(1);

      PdfCosArray procSetArray = new PdfCosArray();
      procSetArray.Add(PdfNames.PDF);

      PdfCosDictionary resourcesDictionary = new PdfCosDictionary();
      resourcesDictionary[PdfNames.ProcSet] = procSetArray;

      string opacityOperator = "";
      // An ExtGState named /Opacity is added only for opacities in [0, 1). It sets both CA and ca,
      // so the same alpha applies to stroking and filling, and a "gs" operator opens the stream to
      // select it.
      if (Opacity < 1.0 && Opacity >= 0.0)
      {
        PdfCosDictionaryContainer opacityDictionary = new PdfCosDictionaryContainer();
        opacityDictionary[PdfNames.Type] = PdfNames.ExtGState;
        opacityDictionary[PdfNames.CA] = new PdfCosNumber(Opacity);
        opacityDictionary[PdfNames.ca] = new PdfCosNumber(Opacity);
        PdfCosDictionary extGStateDictionary = new PdfCosDictionary();
        extGStateDictionary["/Opacity"] = opacityDictionary;
        resourcesDictionary[PdfNames.ExtGState] = extGStateDictionary;
        opacityOperator = "/Opacity gs\r\n";
      }

      appearanceStream[PdfNames.Resources] = resourcesDictionary;

      appearanceStream.InternalStream = new PdfBlockStream();
      PdfSyntaxWriter.WriteText(appearanceStream.InternalStream, opacityOperator);

      PdfStandardRectangle baseRectangle = Rectangle;

      double annotationWidth = baseRectangle.Width;
      double annotationHeight = baseRectangle.Height;

      int annotationRotation = Rotation;

      // For quarter turns the bounding box width and height are swapped and a scaling "cm" is
      // written first. For example a 100x50 Rect gives a 50x100 box and "0.5 0 0 2 0 0 cm".
      if (annotationRotation == 90 || annotationRotation == -90 || annotationRotation == 270 || annotationRotation == -270)
      {
        annotationWidth = baseRectangle.Height;
        annotationHeight = baseRectangle.Width;
        double widthScalingFactor = baseRectangle.Width / annotationWidth;
        double heightScalingFactor = baseRectangle.Height / annotationHeight;
        PdfSyntaxWriter.WriteReals(appearanceStream.InternalStream, heightScalingFactor, 0, 0, widthScalingFactor);
        PdfSyntaxWriter.WriteText(appearanceStream.InternalStream, "0 0 cm\n");
      }

      // BBox uses the possibly swapped size. BoxRotationMatrix turns it into the /Matrix for the
      // annotation's rotation.
      double[] bboxArray = new double[] { 0.0, 0.0, annotationWidth, annotationHeight };
      appearanceStream[PdfNames.BBox] = new PdfCosArray(bboxArray);

      double[] matrixArray = ContentStreamBuilder.BoxRotationMatrix(bboxArray, annotationRotation);

      appearanceStream[PdfNames.Matrix] = new PdfCosArray(matrixArray);

      double lineWidth = LineWidth;

      // The index adds 2 for a stroke and 1 for a fill: 0 writes no paint operator, 1 gives "f", 2
      // gives "S" and 3 gives "B". A red line with no interior color gives 2, which is "S".
      string[] operations = new string[] { "", "f", "S", "B" };
      int operationIndex = 0;

      if (LineColor != null && lineWidth > 0.0)
      {
        // GetComponents fills the inherited doubleBuffer, and its return value is passed to
        // WriteDeviceColor with the buffer. The final flag is true here and false for the interior
        // color, which separates line color from fill color.
        int lineColorDenominator = LineColor.GetComponents(doubleBuffer, 0);
        PdfSyntaxWriter.WriteDeviceColor(appearanceStream.InternalStream, doubleBuffer, 0, lineColorDenominator, true);
        operationIndex += 2;
      }

      if (InteriorColor != null)
      {
        int fillColorDenominator = InteriorColor.GetComponents(doubleBuffer, 0);
        PdfSyntaxWriter.WriteDeviceColor(appearanceStream.InternalStream, doubleBuffer, 0, fillColorDenominator, false);
        ++operationIndex;
      }

      // With width 0 no "w" is written, so the stream does not set a width.
      if (lineWidth > 0.0)
      {
        PdfSyntaxWriter.WriteReals(appearanceStream.InternalStream, lineWidth);
        PdfSyntaxWriter.WriteText(appearanceStream.InternalStream, "w\n");
      }

      // Line points are shifted by Rect's lower-left corner into BBox-local coordinates. For
      // example L (10,20)-(110,60) with Rect LLX 0 and LLY 10 becomes (10,10)-(110,50).
      PdfCosArray linePoints = CosDict[PdfNames.L] as PdfCosArray;
      if (linePoints != null && linePoints.Length == 4)
      {
        PdfPoint point1 = new PdfPoint(linePoints.GetElementAsNumber(0) - baseRectangle.LLX, linePoints.GetElementAsNumber(1) - baseRectangle.LLY);
        PdfPoint point2 = new PdfPoint(linePoints.GetElementAsNumber(2) - baseRectangle.LLX, linePoints.GetElementAsNumber(3) - baseRectangle.LLY);

        // The terminal helpers write their subpaths before the "m" of the main line and return the
        // point where the line must begin or end, so it meets the symbol's base or edge.
        PdfPoint startPoint = FindCoords(appearanceStream.InternalStream, point1, point2);
        PdfPoint endPoint = ProcessTerminalTypeCoords(appearanceStream.InternalStream, point1, point2);

        PdfSyntaxWriter.WriteReals(appearanceStream.InternalStream, startPoint.X, startPoint.Y);
        PdfSyntaxWriter.WriteText(appearanceStream.InternalStream, "m\n");
        PdfSyntaxWriter.WriteReals(appearanceStream.InternalStream, endPoint.X, endPoint.Y);
        PdfSyntaxWriter.WriteText(appearanceStream.InternalStream, "l " + operations[operationIndex] + "\n");
      }

      // Encoding happens only after all writes. /Filter is set to FlateDecode to match the encoded
      // data.
      appearanceStream.InternalStream = StreamFilters.FlateEncode(appearanceStream.InternalStream);
      appearanceStream[PdfNames.Filter] = PdfNames.FlateDecode;

      PdfCosDictionary apDictionary = new PdfCosDictionary();
      apDictionary[PdfNames.N] = appearanceStream;

      // The whole /AP entry is replaced by a dictionary holding only the normal appearance /N.
      CosDict[PdfNames.AP] = apDictionary;
      appearance = new PdfAnnotationAppearance(appearanceStream);
    }

    /// <summary>
    /// For None the start point is returned unchanged and nothing is written. The other symbols are
    /// drawn at point1, pointing toward point2.
    /// </summary>
    private PdfPoint FindCoords(System.IO.Stream contentStream, PdfPoint point1, PdfPoint point2)
    {
      PdfLineEndSymbol startSymbol = StartLineSymbol;
      PdfPoint startPoint = null;

      switch (startSymbol)
      {
        case PdfLineEndSymbol.None:
          startPoint = point1;
          break;
        case PdfLineEndSymbol.Circle:
          startPoint = DrawCircleTerminal(contentStream, point1, point2);
          break;
        case PdfLineEndSymbol.ClosedArrow:
          startPoint = DrawArrowTerminal(contentStream, point1, point2, false);
          break;
        case PdfLineEndSymbol.OpenArrow:
          startPoint = DrawArrowTerminal(contentStream, point1, point2, true);
          break;
      }

      return startPoint;
    }

    /// <summary>
    /// Same mapping as FindCoords for the end symbol, with the arguments swapped so the symbol sits
    /// at point2 and faces back toward point1.
    /// </summary>
    private PdfPoint ProcessTerminalTypeCoords(System.IO.Stream contentStream, PdfPoint point1, PdfPoint point2)
    {
      PdfLineEndSymbol endSymbol = EndLineSymbol;
      PdfPoint endPoint = null;

      switch (endSymbol)
      {
        case PdfLineEndSymbol.None:
          endPoint = point2;
          break;
        case PdfLineEndSymbol.Circle:
          endPoint = DrawCircleTerminal(contentStream, point2, point1);
          break;
        case PdfLineEndSymbol.ClosedArrow:
          endPoint = DrawArrowTerminal(contentStream, point2, point1, false);
          break;
        case PdfLineEndSymbol.OpenArrow:
          endPoint = DrawArrowTerminal(contentStream, point2, point1, true);
          break;
      }

      return endPoint;
    }

    /// <summary>
    /// point1 is the tip and point2 the far end of the line. The arrow is one third of the line
    /// length or five line widths, whichever is smaller. The angle uses a flipped y difference, so
    /// the base is tip + arrowLength * (cos, -sin), which lies toward point2.
    /// </summary>
    private PdfPoint DrawArrowTerminal(System.IO.Stream contentStream, PdfPoint point1, PdfPoint point2, bool drawOpenedArrow)
    {
      double lineWidth = LineWidth;
      double length = Math.Sqrt((point1.X - point2.X) * (point1.X - point2.X) + (point1.Y - point2.Y) * (point1.Y - point2.Y));
      double arrowLength = Math.Min(length / 3, lineWidth * 5);
      double angle = Math.Atan2(point1.Y - point2.Y, point2.X - point1.X);
      double arrowBaseX = point1.X + arrowLength * Math.Cos(angle);
      double arrowBaseY = point1.Y - arrowLength * Math.Sin(angle);
      // The two barb ends lie half an arrow length on each side of the base, perpendicular to the
      // line. For example a tip at (0,0), far end (30,0) and width 1 give length 5, base (5,0) and
      // barbs at (5,-2.5) and (5,2.5).
      double x1 = arrowBaseX - (arrowLength / 2.0) * Math.Sin(angle);
      double y1 = arrowBaseY - (arrowLength / 2.0) * Math.Cos(angle);
      double x2 = arrowBaseX + (arrowLength / 2.0) * Math.Sin(angle);
      double y2 = arrowBaseY + (arrowLength / 2.0) * Math.Cos(angle);

      PdfSyntaxWriter.WriteReals(contentStream, x1, y1);
      PdfSyntaxWriter.WriteText(contentStream, "m ");
      PdfSyntaxWriter.WriteReals(contentStream, point1.X, point1.Y);
      PdfSyntaxWriter.WriteText(contentStream, "l ");
      PdfSyntaxWriter.WriteReals(contentStream, x2, y2);
      PdfSyntaxWriter.WriteText(contentStream, "l ");
      // Only a closed arrow gets "h", which closes the barbs into a triangle.
      if (!drawOpenedArrow)
      {
        PdfSyntaxWriter.WriteText(contentStream, "h ");
      }

      // An open arrow returns the tip so the line runs all the way to it. A closed arrow returns
      // the base so the line stops at the triangle's back edge.
      PdfPoint actualEndPoint = drawOpenedArrow ? point1 : new PdfPoint(arrowBaseX, arrowBaseY);
      return actualEndPoint;
    }

    private PdfPoint DrawCircleTerminal(System.IO.Stream contentStream, PdfPoint point1, PdfPoint point2)
    {
      double lineWidth = LineWidth;
      double length = Math.Sqrt((point1.X - point2.X) * (point1.X - point2.X) + (point1.Y - point2.Y) * (point1.Y - point2.Y));
      // The radius is one third of the line length or three line widths, whichever is smaller. For
      // example length 30 and width 1 give a radius of 3.
      double radius = Math.Min(length / 3, lineWidth * 3);
      double angle = Math.Atan2(point1.Y - point2.Y, point2.X - point1.X);
      // The returned point lies one radius from the center toward point2, on the circle's edge. In
      // the example above, a center at (0,0) with the far end at (30,0) returns (3,0).
      double arrowBaseX = point1.X + radius * Math.Cos(angle);
      double arrowBaseY = point1.Y - radius * Math.Sin(angle);

      // Constant used to compute control points of cubic Bezier curves when approximating a circle.
      const double cubicBezierControlPointsConst = 0.55229997634887695312;

      // The circle is four cubic Bezier quarter arcs around point1, starting at its rightmost
      // point and running counterclockwise through the top, left and bottom back to the start.
      PdfSyntaxWriter.WriteReals(contentStream, point1.X + radius, point1.Y);
      PdfSyntaxWriter.WriteText(contentStream, "m\n");

      PdfSyntaxWriter.WriteReals(contentStream, point1.X + radius, point1.Y + radius * cubicBezierControlPointsConst, point1.X + radius * cubicBezierControlPointsConst, point1.Y + radius, point1.X, point1.Y + radius);
      PdfSyntaxWriter.WriteText(contentStream, "c\n");

      PdfSyntaxWriter.WriteReals(contentStream, point1.X - radius * cubicBezierControlPointsConst, point1.Y + radius, point1.X - radius, point1.Y + radius * cubicBezierControlPointsConst, point1.X - radius, point1.Y);
      PdfSyntaxWriter.WriteText(contentStream, "c\n");

      PdfSyntaxWriter.WriteReals(contentStream, point1.X - radius, point1.Y - radius * cubicBezierControlPointsConst, point1.X - radius * cubicBezierControlPointsConst, point1.Y - radius, point1.X, point1.Y - radius);
      PdfSyntaxWriter.WriteText(contentStream, "c\n");

      PdfSyntaxWriter.WriteReals(contentStream, point1.X + radius * cubicBezierControlPointsConst, point1.Y - radius, point1.X + radius, point1.Y - radius * cubicBezierControlPointsConst, point1.X + radius, point1.Y);
      PdfSyntaxWriter.WriteText(contentStream, "c\n");

      return new PdfPoint(arrowBaseX, arrowBaseY);
    }
  }
}
