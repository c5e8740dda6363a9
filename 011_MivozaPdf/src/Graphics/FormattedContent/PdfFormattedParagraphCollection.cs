namespace Mivoza.Pdf.Graphics.FormattedContent
{
	using System;
	using System.Collections.ObjectModel;

	/// <summary>
	/// Represents a collection of formatted text paragraphs.
	/// </summary>
	public class PdfFormattedParagraphCollection : Collection<PdfFormattedParagraph>
	{
		/// <summary>
		/// Constructs formatted paragraph collection.
		/// </summary>
		internal PdfFormattedParagraphCollection()
			: base()
		{
		}

		/// <summary>
		/// Adds a formatted text paragraph with the given text content using the default formatting options.
		/// </summary>
		/// <param name="content">The paragraph text content.</param>
		public PdfFormattedParagraph Add(string content)
		{
			// Null is rejected here, before a paragraph is built, so the collection never holds a
			// paragraph made from null content.
			if (content == null)
				throw new ArgumentNullException("content");

			var paragraph = new PdfFormattedParagraph(content);
			// The new paragraph goes through the base Add, so it lands at the end of the
			// collection, and it is returned so the caller can keep formatting it.
			Add(paragraph);
			return paragraph;
		}

        /// <summary>
        /// Adds a formatted text paragraph with the given consequent formatted text blocks.
        /// </summary>
        /// <param name="blocks">The paragraph formatted text blocks.</param>                
        public PdfFormattedParagraph Add(params PdfFormattedBlock[] blocks)
        {
            // A params call with no arguments passes an empty array, not null, so an empty
            // paragraph is still allowed; only an explicit null array is refused.
            if (blocks == null)
                throw new ArgumentNullException("blocks");

            var paragraph = new PdfFormattedParagraph(blocks);
            Add(paragraph);
            return paragraph;
        }
	}
}
