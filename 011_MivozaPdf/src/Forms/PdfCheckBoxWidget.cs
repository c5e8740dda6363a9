using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Annotations;
using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.Forms
{
	/// <devdoc>
	///     <seealso cref="Mivoza.Pdf.Forms.PdfCheckWidget" />
	///     <seealso cref="Mivoza.Pdf.Forms.PdfRadioButtonWidget" />
	/// <include file='../Doc/PdfCheckBoxWidget.xml' path='//Doc/DocMembers/Members[@name="PdfCheckBoxWidget"]/*' />
	/// </devdoc>
	public class PdfCheckBoxWidget : PdfCheckWidget
	{


		/// <devdoc>
		///     <summary>
		///       Creates an instance of a PdfCheckBoxWidget.
		///     </summary>
		/// <include file='../Doc/PdfCheckBoxWidget.xml' path='//Doc/DocMembers/Members[@name="PdfCheckBoxWidget"]/Init/*' />
		/// </devdoc>
		public PdfCheckBoxWidget()
		{
		}

		/// <exclude/>
		internal PdfCheckBoxWidget(PdfCosDictionary cosDictionary) : base(cosDictionary)
		{
		}

	}
}
