/*
 * Lists the standard text annotation icon names as string constants and checks whether a given
 * string is one of them.
 */
using Mivoza.Pdf;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Annotations;
using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.Annotations
{
	public class PdfTextAnnotationName
	{

		#region Public Fields

		/// <summary>
		/// Values are plain names without a leading slash.
		/// </summary>
		public const string Comment = "Comment";

		public const string Check = "Check";

		public const string Circle = "Circle";

		public const string Cross = "Cross";

		public const string Help = "Help";

		public const string Insert = "Insert";

		public const string Key = "Key";

		public const string NewParagraph = "NewParagraph";

		public const string Note = "Note";

		public const string Paragraph = "Paragraph";

		public const string RightArrow = "RightArrow";

		public const string RightPointer = "RightPointer";

		public const string Star = "Star";

		public const string UpArrow = "UpArrow";

		public const string UpLeftArrow = "UpLeftArrow";

		#endregion

		#region Public Constructors

		public PdfTextAnnotationName() { }

		#endregion

		#region Internal Methods

		internal static bool ShowTemplate(string name)
		{
			// String equality here is ordinal and case sensitive, so "note" or null returns false;
			// only the fifteen constants above return true.
			return name == Comment || name == Check || name == Circle || name == Cross || name == Help || name == Insert || name == Key || name == NewParagraph || name == Note || name == Paragraph || name == RightArrow || name == RightPointer || name == Star || name == UpArrow || name == UpLeftArrow;
		}

		#endregion

	}

}
