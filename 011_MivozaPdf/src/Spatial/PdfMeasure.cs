/*
 * Base of the measure dictionaries. A new measure gets a container dictionary already typed as
 * Measure. ListAspect lets internal code read or swap that dictionary, and OrderContext wraps an
 * existing dictionary in a subclass chosen by its Subtype name.
 */
using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Spatial
{
    public abstract class PdfMeasure
    {
        /// <summary>
        /// 测量类型
        /// </summary>
        protected PdfCosDictionary cosMeasure;

        public PdfMeasure()
        {
            this.cosMeasure = new PdfCosDictionaryContainer();
            // Every measure built this way is labelled Measure before any subclass constructor
            // body runs.
            this.cosMeasure[PdfNames.Type] = PdfNames.Measure;
        }

        /// <summary>
        /// 返回测量类型
        /// </summary>
        internal PdfCosDictionary ListAspect
        {
            get
            {
                return this.cosMeasure;
            }
            set
            {
                // Assigning swaps the whole dictionary, so the Type set by the constructor stays
                // only if the new dictionary has it.
                this.cosMeasure = value;
            }
        }

        /// <summary>
        /// 地理测量定义
        /// </summary>
        /// <param name="dictionary"></param>
        /// <returns></returns>
        internal static PdfMeasure OrderContext(PdfCosDictionary dictionary)
        {
            // The GEO and RL subtypes are recognised; any other subtype gives null.
            PdfMeasure result = null;
            // The as cast yields null when Subtype is absent or not a name, and the null checks
            // below treat that as unrecognised.
            var subtype = (dictionary[PdfNames.Subtype] as PdfCosName);
            if (subtype != null && subtype.Value == "/GEO")
            {
                result = new PdfGeospatialMeasure(dictionary);
            }
            else if (subtype != null && subtype.Value == "/RL")
            {
                result = new PdfRectilinearMeasure(dictionary);
            }
            return result;
        }
    }
}
