/*
 * Wraps a PDF coordinate-system dictionary and exposes its EPSG code and WKT text as typed
 * properties that read and write keys in that dictionary. The parameterless constructor starts
 * with an empty dictionary, which the geographic subclass then stamps with its Type. The internal
 * constructors replace it with an existing dictionary, so edits go straight into that dictionary.
 * DisableActivator picks a subclass from the dictionary's /Type name.
 */
using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Spatial
{
    public abstract class PdfCoordinateSystem
    {
        /// <summary>
        /// 定义坐标系统类
        /// </summary>
        protected PdfCosDictionary cosCoodinateSystem;

        /// <summary>
        /// 实例化坐标系统类
        /// </summary>
        public PdfCoordinateSystem()
        {
            this.cosCoodinateSystem = new PdfCosDictionary();
        }

        /// <summary>
        /// 返回定义坐标系统类
        /// </summary>
        internal PdfCosDictionary ShowTemplate
        {
            get
            {
                return this.cosCoodinateSystem;
            }
        }

        public int EPSG
        {
            get
            {
                // 0 is passed as the fallback value for the /EPSG lookup.
                return this.cosCoodinateSystem.GetKeyValueAsInteger("/EPSG", 0);
            }
            set
            {
                this.cosCoodinateSystem[PdfNames.EPSG] = new PdfCosNumber(value);
            }
        }

        public string WellKnownText
        {
            get
            {
                return this.cosCoodinateSystem.GetKeyValueAsString("/WKT", null);
            }
            set
            {
                // A null value is stored as null under WKT instead of being wrapped in a string.
                if (value != null)
                {
                    this.cosCoodinateSystem[PdfNames.WKT] = new PdfCosString(value);
                    return;
                }
                this.cosCoodinateSystem[PdfNames.WKT] = null;
            }
        }

        internal static PdfCoordinateSystem DisableActivator(PdfCosDictionary dictionary)
        {
            PdfCoordinateSystem result = null;
            var type = (dictionary[PdfNames.Type] as PdfCosName);
            // A missing or non-name Type makes the cast yield null; that, like any value other
            // than GEOGCS or PROJCS, returns null.
            if (type != null)
            {
                if (type.Value == "/GEOGCS")
                {
                    result = new PdfGeographicCoordinateSystem(dictionary);
                }
                else
                {
                    if (type.Value == "/PROJCS")
                    {
                        result = new PdfProjectedCoordinateSystem(dictionary);
                    }
                }
            }
            return result;
        }
    }

    public class PdfGeographicCoordinateSystem : PdfCoordinateSystem
    {
        public PdfGeographicCoordinateSystem()
        {
            // The base constructor has already created the empty dictionary, so this only marks it
            // geographic.
            this.cosCoodinateSystem[PdfNames.Type] = PdfNames.GEOGCS;
        }

        internal PdfGeographicCoordinateSystem(PdfCosDictionary dictionary)
        {
            // The base constructor runs first and creates a fresh dictionary; replacing it here
            // makes the wrapper read and write the passed dictionary.
            this.cosCoodinateSystem = dictionary;
        }
    }
}
