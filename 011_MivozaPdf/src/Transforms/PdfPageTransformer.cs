using System;

namespace Mivoza.Pdf.Transforms
{
	/// <summary>
	/// Represents a class that is capable of applying a transform to page content.
	/// </summary>
	public class PdfPageTransformer
	{
		private PdfPage _page;

		/// <summary>
		/// Creates new instance of PdfPageTransformer class.
		/// </summary>
		/// <param name="page">Instance of PdfPage which content should be transformed.</param>
		public PdfPageTransformer(PdfPage page)
		{
			if (page == null)
			{
				throw new ArgumentNullException("page");
			}

			_page = page;
		}

		/// <summary>
		/// Applies specied transform to the content of the page represented by this PdfPageTransformer instance.
		/// </summary>
		/// <param name="pageTransform">An instance of the PdfPageTransform class representing the transform to apply.</param>
		public void ApplyTransform(PdfPageTransform pageTransform)
		{
			// The page must be assigned as context before the transform runs, because the
			// transform reads its resources and contents from it.
			pageTransform.Context = _page;
			pageTransform.ListAspect();
		}
	}
}
