using System;
using System.Collections.Generic;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Text
{
	/// <summary>
	/// PDF text rendering and measuring.
	/// </summary>
	public class PdfTextEngine
	{
		/// <summary>
		/// Creates instance of this class.
		/// </summary>
		internal PdfTextEngine()
		{
		}

		/// <summary>
		/// Returns dimensions of specified string when rendered using specified font.
		/// </summary>
		/// <param name="s">String to measure.</param>
		/// <param name="font">Font that will be used to measure string.</param>
		/// <returns>Dimensions of string.</returns>
		public static PdfSize MeasureString(string s, PdfFont font)
		{
			if (s == null)
			{
				throw new ArgumentNullException("s cannot be null.");
			}

			if (font == null)
			{
				throw new ArgumentNullException("font cannot be null.");
			}

			PdfSize size = new PdfSize();

			size.Width = font.GetTextWidth(s);
			size.Height = font.Height;

			return size;
		}

		/// <summary>
		/// Splits string into multiple text lines by inserting line-breaks when needed.
		/// </summary>
		/// <param name="s">String to layout.</param>
		/// <param name="font">Font that will be used to measure length of string and sub-strings.</param>
		/// <param name="width">Maximum line length of each sub-string. String will can split on word boundaries, words that exceed line length will be split on letter boundaries.</param>
		/// <returns>Collection of text lines.</returns>
		public static PdfTextLineCollection WrapString(string s, PdfFont font, double width)
		{
			return WrapString(s, font, width, false);
		}

		/// <summary>
		/// Splits string into multiple text lines by inserting line-breaks when needed.
		/// </summary>
		/// <param name="s">String to layout.</param>
		/// <param name="font">Font that will be used to measure length of string and sub-strings.</param>
		/// <param name="width">Maximum line length of each sub-string. String will can split on word boundaries, words that exceed line length will be split on letter boundaries.</param>
		/// <param name="forceLongWordsWrap">Indicates whether to split words that are longer than width on character boundary.</param>
		/// <returns>Collection of text lines.</returns>
		public static PdfTextLineCollection WrapString(string s, PdfFont font, double width, bool forceLongWordsWrap)
		{
			if (s == null)
			{
				throw new ArgumentNullException("s cannot be null.");
			}

			if (font == null)
			{
				throw new ArgumentNullException("font cannot be null.");
			}

			if (width <= 0)
			{
				throw new ArgumentOutOfRangeException("width cannot be less than or equal to 0.");
			}

			List<PdfTextLine> wrappedString = new List<PdfTextLine>();

			PdfStringLayoutOptions layouting = new PdfStringLayoutOptions();
			layouting.Width = width;
			layouting.ForceLongWordsWrap = forceLongWordsWrap;

			List<string> lines = TextLayoutHelper.SplitLines(s, font, layouting);

			for (int i = 0; i < lines.Count; i++)
			{
				string lineText = lines[i];

				string lineTextTrimmed = lineText.TrimEnd(new char[] { ' ', '\r', '\n', '\t' });

				PdfTextLine line = new PdfTextLine(lineTextTrimmed, new PdfVisualRectangle(0, 0, font.GetTextWidth(lineTextTrimmed), font.Height));

				wrappedString.Add(line);
			}

			return new PdfTextLineCollection(wrappedString);
		}

		/// <summary>
		/// Returns height of specified text when layouted in specified rectangle using specified font.
		/// </summary>
		/// <param name="s">String to measure.</param>
		/// <param name="font">Font that will be used to measure strings length.</param>
		/// <param name="width">Width of rectangle in which string is laid.</param>
		/// <returns>Height of text.</returns>
		public static double GetStringHeight(string s, PdfFont font, double width)
		{
			return GetStringHeight(s, font, width, false);
		}

		/// <summary>
		/// Returns height of specified text when layouted in specified rectangle using specified font.
		/// </summary>
		/// <param name="s">String to measure.</param>
		/// <param name="font">Font that will be used to measure strings length.</param>
		/// <param name="width">Width of rectangle in which string is laid.</param>
		/// <param name="forceLongWordsWrap">Indicates whether to split words that are longer than width on character boundary.</param>
		/// <returns>Height of text.</returns>
		public static double GetStringHeight(string s, PdfFont font, double width, bool forceLongWordsWrap)
		{
			PdfTextLineCollection layout = WrapString(s, font, width, forceLongWordsWrap);

			return layout.Count * font.Height;
		}

		/// <summary>
		/// Returns part of string that fits in specified rectangle when layouted using specified font.
		/// </summary>
		/// <param name="s">String which is laid into rectangle.</param>
		/// <param name="font">Font that will be used to measure strings length.</param>
		/// <param name="width">Width of rectangle in which string is laid.</param>
		/// <param name="height">Height of rectangle in which string is laid.</param>
		/// <returns>Part of string that fits min specified rectangle.</returns>
		public static string GetStringInBox(string s, PdfFont font, double width, double height)
		{
			return GetStringInBox(s, font, width, height, false);
		}

		/// <summary>
		/// Returns part of string that fits in specified rectangle when layouted using specified font.
		/// </summary>
		/// <param name="s">String which is laid into rectangle.</param>
		/// <param name="font">Font that will be used to measure strings length.</param>
		/// <param name="width">Width of rectangle in which string is laid.</param>
		/// <param name="height">Height of rectangle in which string is laid.</param>
		/// <param name="forceLongWordsWrap">Indicates whether to split words that are longer than width on character boundary.</param>
		/// <returns>Part of string that fits min specified rectangle.</returns>
		public static string GetStringInBox(string s, PdfFont font, double width, double height, bool forceLongWordsWrap)
		{
			if (s == null)
			{
				throw new ArgumentNullException("s cannot be null.");
			}

			if (font == null)
			{
				throw new ArgumentNullException("font cannot be null.");
			}

			if (width <= 0)
			{
				throw new ArgumentOutOfRangeException("width cannot be less than or equal to 0.");
			}

			PdfStringLayoutOptions layouting = new PdfStringLayoutOptions();
			layouting.Width = width;
			layouting.ForceLongWordsWrap = forceLongWordsWrap;

			List<string> lines = TextLayoutHelper.SplitLines(s, font, layouting);

			int linesToWrite = Math.Min((int)(height / font.Height), lines.Count);

			System.Text.StringBuilder builder = new System.Text.StringBuilder();

			for (int i = 0; i < linesToWrite; i++)
			{
				builder.Append(lines[i]);
			}

			return builder.ToString();
		}
	}
}
