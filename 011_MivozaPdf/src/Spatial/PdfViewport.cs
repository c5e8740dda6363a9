/*
 * Wraps a viewport dictionary so that its bounds, name, measure and point data are read from and
 * written into that dictionary. The public constructor builds a new dictionary with a zero-size
 * rectangle. The internal constructor wraps an existing dictionary and caches wrappers for the
 * BBox, Measure and PtData entries that hold the expected object type. Setters update the cached
 * wrapper and the dictionary entry together, while Name is read from the dictionary on each
 * access.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.Spatial
{
    /// <summary>
    /// Represents rectanglular area of viewport.
    /// </summary>
    public class PdfViewport
    {
        private PdfCosDictionary cosViewport;

        private PdfStandardRectangle bounds;

        private PdfMeasure measure;

        private PdfPointData pointData;

        /// <summary>
        /// Initializes a new instance.
        /// </summary>
        public PdfViewport()
        {
            cosViewport = new PdfCosDictionaryContainer();
            cosViewport[PdfNames.Type] = PdfNames.Viewport;
            // Assigning through the Bounds setter writes the BBox entry as well as the field.
            Bounds = new PdfStandardRectangle(0, 0, 0, 0);
        }

        internal PdfViewport(PdfCosDictionary cosViewport)
        {
            this.cosViewport = cosViewport;

            PdfCosArray cosBounds = cosViewport[PdfNames.BBox] as PdfCosArray;
            if (cosBounds != null)
            {
                // The rectangle takes the file's array through its CosArray setter, so Bounds
                // shows the stored coordinates.
                bounds = new PdfStandardRectangle();
                bounds.CosArray = cosBounds;
            }

            // An entry that is missing or of another type leaves its field null.
            PdfCosDictionary cosMeasure = cosViewport[PdfNames.Measure] as PdfCosDictionary;
            if (cosMeasure != null)
            {
                // The concrete measure wrapper is chosen by PdfMeasure.OrderContext from the
                // dictionary.
                measure = PdfMeasure.OrderContext(cosMeasure);
            }

            PdfCosDictionary cosPointData = cosViewport[PdfNames.PtData] as PdfCosDictionary;
            if (cosPointData != null)
            {
                pointData = new PdfPointData(cosPointData);
            }
        }

        /// <summary>
        /// Returns the underlying dictionary, which PdfViewportCollection uses to keep its array in
        /// step with its items.
        /// </summary>
        internal PdfCosDictionary DisconnectEditor
        {
            get
            {
                return cosViewport;
            }
        }

        //BBox
        /// <summary>
        /// Gets or sets the rectangular bounds of the viewport on the page.
        /// </summary>
        public PdfStandardRectangle Bounds
        {
            get
            {
                return bounds;
            }
            set
            {
                // Unlike Name, Measure and PointData, a null value is rejected here instead of
                // clearing the entry.
                if (value == null)
                    throw new System.ArgumentNullException("Bounds");

                bounds = value;
                cosViewport[PdfNames.BBox] = bounds.CosArray;
            }
        }

        //Name
        /// <summary>
        /// Gets or sets descriptive text string of viewport.
        /// </summary>
        public string Name
        {
            get
            {
                // Nothing is cached, so a missing Name entry yields null.
                string name = cosViewport.GetKeyValueAsString("/Name", null);
                return name;
            }
            set
            {
                if (value != null)
                    cosViewport[PdfNames.Name] = new PdfCosString(value);
                else
                    cosViewport[PdfNames.Name] = null;
            }
        }

        //Measure
        /// <summary>
        /// Gets or sets viewport coordinate system.
        /// </summary>
        public PdfMeasure Measure
        {
            get
            {
                return measure;
            }
            set
            {
                measure = value;
                // A null measure sets the Measure entry to null.
                if (measure != null)
                    cosViewport[PdfNames.Measure] = measure.ListAspect;
                else
                    cosViewport[PdfNames.Measure] = null;
            }
        }

        //PtData
        /// <summary>
        /// Gets or sets viewport's point data dictionary.
        /// </summary>
        public PdfPointData PointData
        {
            get
            {
                return pointData;
            }
            set
            {
                pointData = value;
                if (pointData != null)
                    cosViewport[PdfNames.PtData] = pointData.CosDictionary;
                else
                    cosViewport[PdfNames.PtData] = null;
            }
        }
    }
}
