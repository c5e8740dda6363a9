/*
 * Base types for barcodes that emit bar rectangles through a painter. PdfBarcode holds the colors,
 * the data, the quiet zones and the module dimensions, with defaults set in its constructor, and
 * subclasses override validation, sizing and Render. RenderBars turns an array of run widths into
 * alternating bar and space rectangles, and GetBarsArray builds such an array from a bit pattern.
 * Pdf2DBarcode adds a byte payload that GetData prefers over the string data.
 */
using System;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
	/// <summary>
	/// Represents barcode.
	/// </summary>
	public abstract class PdfBarcode
	{
		/// <summary>
		/// Every bar rectangle goes through this painter's BuildNode, and TargetGraphics reads and
		/// writes its DisableActivator member.
		/// </summary>
		internal BarcodePainter painter;

		protected double left;

		internal double top;

		protected PdfColor backgroundColor;

		protected PdfColor barColor;

		protected PdfColor textColor;

		protected string data;

		PdfBarcodeQuietZones quietZones;

		protected double xDimension;

		protected double yDimension;

		public PdfBarcode()
			: base()
		{

			// Defaults are a white background with black bars and text.
			backgroundColor = new PdfRgbColor(0xff, 0xff, 0xff);
			barColor = new PdfRgbColor(0, 0, 0);
			textColor = new PdfRgbColor(0, 0, 0);

			painter = new BarcodePainter();

			// These defaults are assigned to the fields directly, so the setters' checks for
			// values above zero are not applied here.
			xDimension = 0.864;
			yDimension = 50;

			quietZones = new PdfBarcodeQuietZones();
			// All four quiet zones start at 3.
			quietZones.Left = quietZones.Right = quietZones.Top = quietZones.Bottom = 3;
		}


		internal PdfGraphics TargetGraphics
		{
			get { return painter.DisableActivator; }
			set { painter.DisableActivator = value; }
		}

		internal double QuietZoneLeft
		{
			get { return quietZones.Left; }
		}

		internal double QuietZoneRight
		{
			get { return quietZones.Right; }
		}

		internal double QuietZoneTop
		{
			get { return quietZones.Top; }
		}

		internal double QuietZoneBottom
		{
			get { return quietZones.Bottom; }
		}

		internal double Left
		{
			get { return left; }
			set { left = value; }
		}

		internal double Top
		{
			get { return top; }
			set { top = value; }
		}

		/// <summary>
		/// Gets actual barcode width.
		/// </summary>
		public double Width
		{
			get { return GetActualWidth(); }
		}

		/// <summary>
		/// Gets actual barcode height.
		/// </summary>
		public double Height
		{
			get { return GetActualHeight(); }
		}

		/// <summary>
		/// Specifies background color.
		/// </summary>
		public PdfColor BackgroundColor
		{
			get { return backgroundColor; }
			set { backgroundColor = value; }
		}

		/// <summary>
		/// Specifies color of barcode bars.
		/// </summary>
		public PdfColor BarColor
		{
			get { return barColor; }
			set { barColor = value; }
		}

		/// <summary>
		/// Specifies color of human-readable barcode text.
		/// </summary>
		public PdfColor TextColor
		{
			get { return textColor; }
			set { textColor = value; }
		}

		/// <summary>
		/// Specifies barcode data.
		/// </summary>
		public string Data
		{
			get { return data; }
			set
			{
				// The subclass override decides validity, and on failure the previous data is
				// kept; the base check accepts any string, including null.
				if (!ValidateData(value))
				{
					throw new ArgumentOutOfRangeException("Data", "Unsupported characters in barcode data or invalid data length.");
				}

				data = value;
			}
		}

		/// <summary>
		/// Specifies width of quiet zones.
		/// </summary>
		public PdfBarcodeQuietZones QuietZones
		{
			get { return quietZones; }
		}

		/// <summary>
		/// Specifies barcode X dimension.
		/// </summary>
		public double XDimension
		{
			get { return xDimension; }
			set
			{
				if (value <= 0)
				{
					throw new ArgumentOutOfRangeException("XDimension", "XDimension cannot be less than or equal to zero.");
				}

				xDimension = value;
			}
		}

		/// <summary>
		/// Specifies barcode Y dimension.
		/// </summary>
		public virtual double YDimension
		{
			get { return yDimension; }
			set
			{
				if (value <= 0)
				{
					throw new ArgumentOutOfRangeException("YDimension", "YDimension cannot be less than or equal to zero.");
				}

				yDimension = value;
			}
		}

		protected virtual void Initialize()
		{ }

		/// <summary>
		/// The base returns 0 until a subclass computes its real size.
		/// </summary>
		protected virtual double GetActualWidth()
		{
			return 0;
		}

		protected virtual double GetActualHeight()
		{
			return 0;
		}

		protected internal virtual bool ValidateData(string rawData)
		{
			return true;
		}

		protected internal virtual void Render()
		{ }

		internal virtual double DrawSymbol(char symbol, double left, double top, double height, double barWidth)
		{
			return 0;
		}


		/// <summary>
		/// Each byte is a width in modules, scaled by barWidth, and entries alternate bar and
		/// space, starting with a bar when evenIsBar is true. Spaces advance left but draw nothing.
		/// For example, {2,1,3} with barWidth 0.5 draws widths 1 and 1.5 with a gap of 0.5, and
		/// returns the full span of 3.
		/// </summary>
		protected internal double RenderBars(byte[] bars, double left, double top, double barWidth, double barHeight, bool evenIsBar)
		{
			double startLeft = left;

			bool isBar = evenIsBar;

			for (int i = 0; i < bars.Length; i++)
			{
				if (isBar)
				{
					this.painter.BuildNode(left, top, bars[i] * barWidth, barHeight, this.barColor);
				}

				left += bars[i] * barWidth;

				isBar = !isBar;
			}

			return left - startLeft;
		}

		/// <summary>
		/// Bits are read from least significant upward, and each run of equal bits becomes one
		/// width, filled from the end so the most significant run comes first. For example, 13
		/// (binary 1101) with bitCount 4 and barCount 3 gives {2,1,1}. barCount must equal the run
		/// count: fewer overruns the index, more leaves leading zeros.
		/// </summary>
		protected internal byte[] GetBarsArray(int bitCode, byte bitCount, int barCount, byte stopBarWidth)
		{
			byte[] bars = new byte[stopBarWidth > 0 ? barCount + 1 : barCount];

			int barsIndex = bars.Length - 1;

			// A stop width, if given, becomes the last entry after the runs.
			if (stopBarWidth > 0)
			{
				bars[barsIndex] = stopBarWidth;

				barsIndex--;
			}

			byte currentBarWidth = 0;

			// Seeding with the lowest bit lets the first bit extend a run instead of closing an
			// empty one.
			int currentBit = bitCode & 1;

			for (int i = 0; i < bitCount; i++)
			{
				int nextBit = (bitCode >> i) & 1;

				if (nextBit == currentBit)
				{
					currentBarWidth++;
				}
				else
				{
					bars[barsIndex] = currentBarWidth;

					barsIndex--;

					currentBarWidth = 1;
				}

				currentBit = nextBit;
			}

			bars[barsIndex] = currentBarWidth;

			return bars;
		}
	}

	/// <summary>
	/// Represents two dimensional (2D) barcode.
	/// </summary>
	public abstract class Pdf2DBarcode : PdfBarcode
	{
		protected byte[] binaryData;

		/// <summary>
		/// Initializes a new instance of the Pdf2DBarcode class.
		/// </summary>
		public Pdf2DBarcode()
			: base()
		{
			data = null;

			// 2D barcodes replace the base defaults with a shorter module height.
			xDimension = 0.864f;
			yDimension = 9;
		}

		/// <summary>
		/// Specifies binary barcode data.
		/// </summary>
		public byte[] BinaryData
		{
			get { return binaryData; }
			set { binaryData = value; }
		}

		/// <summary>
		/// Bytes set through BinaryData take precedence, and string data is encoded with
		/// PdfDocEncoding. The result is null when neither is set.
		/// </summary>
		protected byte[] GetData()
		{
			if (binaryData != null)
			{
				return binaryData;
			}
			else if (data != null)
			{
				return PdfDocEncoding.Instance.GetBytes(data);
			}

			return null;
		}

		protected internal override bool ValidateData(string rawData)
		{
			return true;
		}
	}
}
