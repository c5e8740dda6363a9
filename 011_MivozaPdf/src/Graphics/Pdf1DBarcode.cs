using Mivoza.Pdf.Pcl;

using System.Collections.Generic;

namespace Mivoza.Pdf.Graphics
{
	/// <summary>
	/// Represents 1 dimensional (1D) barcode.
	/// </summary>
	public abstract class Pdf1DBarcode : PdfBarcode
	{
		/// <summary>
		/// Instantiates a new instance of <see cref="Pdf1DBarcode"/>.
		/// </summary>
		public Pdf1DBarcode()
		{
			enableCheckSum = false;
			xDimension = 0.8640000224113464;
			font = new PdfStandardFont(PdfStandardFontFace.Helvetica, 10);
			barcodeTextPosition = PdfBarcodeTextPosition.Bottom;
			showCheckSum = false;
			showStartStopCharacters = true;
			intercharacterGapSize = 1;
			// Left and right zones are set here, before Initialize, so a subclass can override
			// them there.
			QuietZones.Left = QuietZones.Right = 2;
			requiredLength = null;
			startSymbol = '\0';
			stopSymbol = '\0';
			allowedSymbols = "";
			// The symbol map must exist before Initialize runs, because subclasses fill it in
			// there.
			firstName = new Dictionary<char, BarcodeCharacter>();
			barWidthReduction = 0;
			// Initialize is virtual and runs from the base constructor, before any subclass
			// constructor body executes.
			Initialize();
		}

		/// <summary>
		/// Instantiates a new instance of <see cref="Pdf1DBarcode"/> and initializes it with the specified data.
		/// </summary>
		/// <param name="data">A <see cref="System.String"/> that represents barcode data.</param>
		public Pdf1DBarcode(string data)
			: this()
		{
			Data = data;
		}

		/// <summary>
		/// Gets or sets a value that determines whether barcode check sum is calculated.
		/// </summary>
		public bool EnableCheckSum
		{
			get { return enableCheckSum; }
			set { enableCheckSum = value; }
		}

		/// <summary>
		/// Gets and sets <see cref="Graphics.PdfFont"/> that is used to draw the barcode text.
		/// </summary>
		public PdfFont Font
		{
			get { return font; }
			set { font = value; }
		}

		/// <summary>
		/// Gets or set the position of the barcode text.
		/// </summary>
		public PdfBarcodeTextPosition BarcodeTextPosition
		{
			get { return barcodeTextPosition; }
			set { barcodeTextPosition = value; }
		}

		/// <summary>
		/// Gets or sets a value that determines whether check sum symbols are visible in barcode text. Be default text does not display check sum symbols even if barcode check sum is calculated.
		/// </summary>
		public bool ShowCheckSum
		{
			get { return showCheckSum; }
			set { showCheckSum = value; }
		}
		
		protected double barWidthReduction;

		/// <summary>
		///	Allowed lengths of the barcode data. When not set, data of any length is accepted.
		/// </summary>
		protected int[] requiredLength;
		internal int[] RequiredLength
		{
			get { return requiredLength; }
			set { requiredLength = value; }
		}

		/// <summary>
		///  Specifies whether check sum of the barcode should be calculated.
		/// </summary>
		protected bool enableCheckSum;

		/// <summary>
		///  Specifies <see cref="PdfFont"/> that will be used to draw barcode text if nobarcode text or appropriate font specified.
		///  By default <see cref="PdfStandardFont"/> Helvetica with size 10 will be used to draw barcode text.
		/// </summary>
		protected PdfFont font;

		/// <summary>
		/// Barcode text position.
		/// </summary>
		protected PdfBarcodeTextPosition barcodeTextPosition;

		/// <summary>
		/// Specified whether to display check sum in barcode text.
		/// </summary>
		protected bool showCheckSum;

		/// <summary>
		/// Specified whether to show start and stop symbols if start and stop symbols are absolutely necessary.
		/// </summary>
		protected bool showStartStopCharacters;

		/// <summary>
		/// Symbol that used as the barcode header.
		/// </summary>
		protected char startSymbol;
		internal char StartSymbol
		{
			get { return startSymbol; }
			set { startSymbol = value; }
		}

		/// <summary>
		/// Symbol that used as the barcode footer.
		/// </summary>
		protected char stopSymbol;
		internal char StopSymbol
		{
			get { return stopSymbol; }
			set { stopSymbol = value; }
		}

		/// <summary>
		/// Inner gap between two symbols of the barcode.
		/// </summary>
		protected double intercharacterGapSize;
		internal double IntercharacterGapSize
		{
			get { return intercharacterGapSize; }
			set { intercharacterGapSize = value; }
		}

		/// <summary>
		/// Each 1D barcode has limitations in the characters that can be encoded as barcode.
		/// Only characters from a predefined set can be encoded.
		/// </summary>
		protected string allowedSymbols;
		internal string AllowedSymbols
		{
			get { return allowedSymbols; }
			set { allowedSymbols = value; }
		}

		/// <summary>
		///Represents mapping from the symbols that can be present in barcode to the <see cref="BarcodeCharacter"/> that represents that symbol.
		/// </summary>
		internal Dictionary<char, BarcodeCharacter> firstName;
		internal Dictionary<char, BarcodeCharacter> SymbolMap
		{
			get { return firstName; }
			set { firstName = value; }
		}

		/// <summary>
		/// Provide initialization of the 1D barcode.
		/// </summary>
		protected override void Initialize()
		{
		}

		/// <summary>
		/// Provides calculation of the actual barcode width.
		/// </summary>
		/// <returns>Actual barcode width.</returns>
		protected override double GetActualWidth()
		{
			return GetBarcodeWidth() * xDimension;
		}

		/// <summary>
		/// Provides calculation of the actual barcode height.
		/// </summary>
		/// <returns>Actual barcode height.</returns>
		protected override double GetActualHeight()
		{
			// Height is the bar height plus top and bottom quiet zones, both scaled by the
			// narrow-bar width; text placed above or below adds the font size.
			double height = yDimension + (QuietZoneTop + QuietZoneBottom) * xDimension;

			if (barcodeTextPosition == PdfBarcodeTextPosition.Top || barcodeTextPosition == PdfBarcodeTextPosition.Bottom)
			{
				if (font != null)
					height += font.Size;
			}

			return height;
		}

		/// <summary>
		/// Determines whether specified barcode data valid for this type of 1D barcode.
		/// </summary>
		/// <param name="rawData">The barcode data that should be checked.</param>
		/// <returns><strong>true</strong> if the specified barcode data is valid for current type of 1D barcode; otherwise <strong>false</strong>.</returns>
		protected internal override bool ValidateData(string rawData)
		{
			// Empty or null data is accepted here.
			if (rawData == null || rawData.Length == 0)
				return true;

			for (int i = 0; i < rawData.Length; i++)
			{
				if (this.allowedSymbols.IndexOf(rawData[i]) == -1)
					return false;
			}

			// When set, the length must equal one of the listed values; no list means any length.
			if (requiredLength != null)
			{
				for (int i = 0; i < requiredLength.Length; i++)
				{
					if (rawData.Length == requiredLength[i])
						return true;
				}
				return false;
			}

			return true;
		}

		/// <summary>
		/// Renders the barcode.
		/// </summary>
		protected internal override void Render()
		{
			string barcodeSymbols = GetBarcodeSymbols();

			double barcodeWidthInPoints = GetBarcodeWidth() * xDimension;

			// Nothing is drawn when the total width is zero.
			if (barcodeWidthInPoints == 0)
				return;

			double textHeightInPoints = 0;
			double textYGap = 0;
			double realHeight = Height;
			double realWidth = Width;
			double realPositionY = top + QuietZoneTop * xDimension;


			string barcodeText = GetBarcodeText();
			if (barcodeTextPosition != PdfBarcodeTextPosition.None)
			{
				textHeightInPoints = font.GetTextWidth(barcodeText);
				textYGap = font.Size;
			}

			// The background fills the full Width by Height rectangle, before the bars are drawn,
			// so the bars stay visible on top of it.
			if (backgroundColor != null)
				painter.BuildNode(left, top, realWidth, realHeight, backgroundColor);

			realHeight = realHeight - (QuietZoneTop + QuietZoneBottom) * xDimension;

			double realHeightWithoutText = realHeight;

			if (barcodeTextPosition != PdfBarcodeTextPosition.None)
			{
				if (barcodeTextPosition == PdfBarcodeTextPosition.Top || barcodeTextPosition == PdfBarcodeTextPosition.Bottom)
				{
					// The extra point keeps a one-point gap between the bars and the caption.
					realHeightWithoutText = realHeight - textYGap - 1;

					if (barcodeTextPosition == PdfBarcodeTextPosition.Top)
						realPositionY = realPositionY + textYGap + 1;
				}
			}

			// Drawing starts after the left quiet zone; each symbol is followed by the
			// inter-character gap.
			double startX = QuietZoneLeft * xDimension;
			for (int i = 0; i < barcodeSymbols.Length; i++)
			{
				double symbolWidth = DrawSymbol(barcodeSymbols[i], startX, realPositionY, realHeightWithoutText, xDimension);
				startX = startX + symbolWidth + intercharacterGapSize * xDimension;
			}

			if (barcodeTextPosition != PdfBarcodeTextPosition.None)
			{
				PdfStringVerticalAlign align = barcodeTextPosition == PdfBarcodeTextPosition.Top || barcodeTextPosition == PdfBarcodeTextPosition.TopEmbedded ? PdfStringVerticalAlign.Top : PdfStringVerticalAlign.Bottom;
				painter.DrawString(barcodeText, font, left, top + QuietZoneTop * xDimension, barcodeWidthInPoints, realHeight, textHeightInPoints, align, textColor, backgroundColor);
			}
		}

		/// <summary>
		/// Draw the specified symbol at the specified position in the specified canvas.
		/// </summary>
		/// <param name="symbol">Symbol that should be drawn.</param>
		/// <param name="multiply">Multiplier.</param>
		/// <param name="left">Left position where symbol should be drawn.</param>
		/// <param name="top">Top position where symbol should be drawn.</param>
		/// <param name="height">Symbol height.</param>
		/// <returns>Symbol width.</returns>
		internal override double DrawSymbol(char symbol, double left, double top, double height, double multiply)
		{
			// The indexer throws KeyNotFoundException for a symbol missing from the map, so every
			// symbol reaching here must have an entry.
			BarcodeCharacter design = firstName[symbol];
			double symbolWidth = left;
			left = this.left + left;
			if (design != null)
			{
				for (int i = 0; i < design.Pattern.Length; i++)
				{
					// Even indexes are bars and odd ones are spaces. Each bar is narrowed by
					// barWidthReduction, centred on its slot, and skipped if nothing would remain.
					if (i % 2 == 0 && design.Pattern[i] * multiply - barWidthReduction > 0)
						painter.BuildNode(left + barWidthReduction / 2, top, design.Pattern[i] * multiply - barWidthReduction, height, barColor);

					left = left + design.Pattern[i] * multiply;
				}
			}
			// Returns only this symbol's width, removing the page offset and the starting x that
			// were folded into left.
			return left - this.left - symbolWidth;
		}

		/// <summary>
		/// Returns a width of some symbol in multiplicity of narrow bar width.
		/// </summary>
		/// <returns>The character width.</returns>
		internal virtual double GetSymbolWidth(char symbol)
		{
			BarcodeCharacter design = firstName[symbol];
			if (design == null)
				return 0;

			return design.GetWidth(1);
		}

		/// <summary>
		/// Gets barcode width in multiplicity of the narrowest bar.
		/// </summary>
		protected internal virtual double GetBarcodeWidth()
		{
			// Counts quiet zones and gaps in modules; there is no gap after the last symbol. For
			// example, 2 + 10 + 1 + 10 + 2 = 25 for two 10-module symbols.
			double barcodeWidth = QuietZoneLeft;
			string barcodeSymbols = GetBarcodeSymbols();
			for (int i = 0; i < barcodeSymbols.Length; i++)
			{
				barcodeWidth += GetSymbolWidth(barcodeSymbols[i]);
				if (i != barcodeSymbols.Length - 1)
					barcodeWidth += intercharacterGapSize;
			}

			barcodeWidth += QuietZoneRight;
			return barcodeWidth;
		}

		/// <summary>
		/// Returns a symbol with the specified check sum value.
		/// </summary>
		protected char GetSymbolByValue(int checkValue)
		{
			// Returns the first symbol with a matching value, in dictionary order, so values
			// should be unique among symbols.
			foreach (KeyValuePair<char, BarcodeCharacter> pair in firstName)
			{
				if (pair.Value.Data == checkValue)
					return pair.Value.Symbol;
			}

			// '\0' means no symbol carries that value.
			return '\0';
		}

		/// <summary>
		/// Returns array of check sum symbols.
		/// </summary>
		/// <returns>Array of check sum symbols.</returns>
		protected internal virtual char[] GetCheckSumSymbols()
		{
			return null;
		}

		/// <summary>
		/// Gets whole barcode symbols including start/stop and check sum symbols.
		/// </summary>
		/// <returns>String containing whole barcode symbols.</returns>
		protected virtual string GetBarcodeSymbols()
		{
			char[] checkSumSymbols = null;
			string csSymbols = "";

			checkSumSymbols = GetCheckSumSymbols();

			if (checkSumSymbols != null)
			{
				for (int i = 0; i < checkSumSymbols.Length; i++)
					csSymbols = csSymbols + checkSumSymbols[i];
			}

			// A '\0' start or stop symbol, or turning off showStartStopCharacters, leaves it out
			// entirely.
			string startSymbol = this.startSymbol == '\0' || !showStartStopCharacters ? "" : new string(this.startSymbol, 1);
			string stopSymbol = this.stopSymbol == '\0' || !showStartStopCharacters ? "" : new string(this.stopSymbol, 1);

			string barcode = startSymbol + GetDataToEncode(data) + csSymbols + stopSymbol;

			return barcode;
		}

		/// <summary>
		/// Gets barcode text shown near the barcode.
		/// </summary>
		/// <returns>Barcode text shown near the barcode.</returns>
		protected virtual string GetBarcodeText()
		{
			// The caption never includes the start and stop symbols; check sum symbols appear only
			// when showCheckSum is set.
			string barcodeText = data;

			char[] checkSumSymbols = GetCheckSumSymbols();
			if (showCheckSum && checkSumSymbols != null)
			{
				for (int i = 0; i < checkSumSymbols.Length; i++)
					barcodeText = barcodeText + checkSumSymbols[i];
			}

			return barcodeText;
		}

		/// <summary>
		/// Gets barcode data to encode. Allows to modify barcode data before encoding.
		/// </summary>
		/// <param name="originalData">Original barcode data.</param>
		/// <returns>Barcode data to encode.</returns>
		protected virtual string GetDataToEncode(string originalData)
		{
			return originalData;
		}
	}
}
