/*
 * Polygon annotation that reuses all polyline behavior; only the subtype and annotation type
 * differ.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Annotations
{
	public class PdfPolygonAnnotation : PdfPolylineAnnotation
	{
		public PdfPolygonAnnotation()
		{
			CosDict[PdfNames.Subtype] = PdfNames.Polygon;
			CosDict[PdfNames.Rect] = new PdfCosArray(new double[] { 0, 0, 1, 1 });
			CosDict[PdfNames.C] = new PdfCosArray(new double[] { 1, 0, 0 });
			annotationType = PdfAnnotationType.Polygon;
			// Rebuilds the appearance the base constructor drew while the subtype was still
			// PolyLine, so the path is now closed with h.
			CreateAppearance();
		}

		internal PdfPolygonAnnotation(PdfCosDictionary dictionary): base(dictionary)
		{
			annotationType = PdfAnnotationType.Polygon;
		}
	}

}
