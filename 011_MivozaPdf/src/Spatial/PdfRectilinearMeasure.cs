using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;


namespace Mivoza.Pdf.Spatial
{
    /// <summary>
    /// Represents rectilinear measurement system.
    /// </summary>
    public class PdfRectilinearMeasure : PdfMeasure
    {
        /// <summary>
        /// Each format field mirrors an entry in the measure dictionary; the setters write both, so
        /// the field and the dictionary entry change together.
        /// </summary>
        private PdfNumberFormatCollection xFormat;

        private PdfNumberFormatCollection yFormat;

        private PdfNumberFormatCollection distanceFormat;

        private PdfNumberFormatCollection areaFormat;

        private PdfNumberFormatCollection angleFormat;

        private PdfNumberFormatCollection slopeFormat;

        /// <summary>
        /// Initializes a new instance.
        /// </summary>
        public PdfRectilinearMeasure()
        {
            // The RL subtype marks this measure dictionary as rectilinear, so it is set as soon as
            // the instance is created.
            cosMeasure[PdfNames.Subtype] = PdfNames.RL;
        }

        /// <summary>
        /// Creates instance from existing dictionary.
        /// </summary>
        /// <param name="cosDictionary">Cos dictionary.</param>
        internal PdfRectilinearMeasure(PdfCosDictionary cosDictionary)
        {
            // The given dictionary is used as it is, so later setters write straight into it and
            // the subtype already in it is left alone.
            cosMeasure = cosDictionary;

            // The number format arrays are wrapped, so the format properties read what the file
            // holds.
            xFormat = ReadFormats(PdfNames.X);
            yFormat = ReadFormats(PdfNames.Y);
            distanceFormat = ReadFormats(PdfNames.D);
            areaFormat = ReadFormats(PdfNames.A);
            angleFormat = ReadFormats(PdfNames.T);
            slopeFormat = ReadFormats(PdfNames.S);
        }

        private PdfNumberFormatCollection ReadFormats(PdfCosName key)
        {
            PdfCosArray cosArray = cosMeasure[key] as PdfCosArray;
            return cosArray != null ? new PdfNumberFormatCollection(cosArray) : null;
        }

        //R
        /// <summary>
        /// Gets or sets self descriptive scale ratio of user space unit to real world distance.
        /// </summary>
        public string ScaleRatio
        {
            get
            {
                // Returns null when the R entry is absent.
                string scaleRatio = cosMeasure.GetKeyValueAsString("/R", null);
                return scaleRatio;
            }
            set
            {
                // R has no way to be removed here: null is rejected instead of clearing the entry.
                if (value == null)
                    throw new ArgumentNullException("ScaleRatio");

                cosMeasure[PdfNames.R] = new PdfCosString(value);
            }
        }

        //X
        /// <summary>
        /// Gets or sets optional number format that applies to change of x coordinates.
        /// </summary>
        public PdfNumberFormatCollection X
        {
            get
            {
                return xFormat;
            }
            set
            {
                // X, Distance and Area reject null, so once set their entries cannot be cleared
                // through these setters.
                if (value == null)
                    throw new ArgumentNullException("X");

                xFormat = value;
                cosMeasure[PdfNames.X] = xFormat.CosArray;
            }
        }

        //Y
        /// <summary>
        /// Gets or sets optional number format that applies to change of y coordinates.
        /// </summary>
        public PdfNumberFormatCollection Y
        {
            get
            {
                return yFormat;
            }
            set
            {
                // Unlike X, a null Y format clears the entry instead of throwing.
                yFormat = value;
                if (yFormat != null)
                    cosMeasure[PdfNames.Y] = yFormat.CosArray;
                else
                    cosMeasure[PdfNames.Y] = null;
            }
        }

        //D
        /*
         * Distances along x- and y-axis
         */
        /// <summary>
        /// Gets or sets optional number format that applies to distances along x and y axis when the x and y distances shown are equal.
        /// </summary>
        public PdfNumberFormatCollection Distance
        {
            get
            {
                return distanceFormat;
            }
            set
            {
                if (value == null)
                    throw new ArgumentNullException("Distance");

                distanceFormat = value;
                cosMeasure[PdfNames.D] = distanceFormat.CosArray;
            }
        }

        //A

        /// <summary>
        /// Gets or sets optional number format that applies to areas.
        /// </summary>
        public PdfNumberFormatCollection Area
        {
            get
            {
                return areaFormat;
            }
            set
            {
                if (value == null)
                    throw new ArgumentNullException("Area");

                areaFormat = value;
                cosMeasure[PdfNames.A] = areaFormat.CosArray;
            }
        }

        //T

        /// <summary>
        /// Gets or sets optional number format that applies to angles.
        /// </summary>
        public PdfNumberFormatCollection Angle
        {
            get
            {
                return angleFormat;
            }
            set
            {
                // A null angle format clears the T entry.
                angleFormat = value;
                if (angleFormat != null)
                    cosMeasure[PdfNames.T] = angleFormat.CosArray;
                else
                    cosMeasure[PdfNames.T] = null;
            }
        }

        //S
        /// <summary>
        /// Gets or sets optional number format that applies to slopes.
        /// </summary>
        public PdfNumberFormatCollection Slope
        {
            get
            {
                return slopeFormat;
            }
            set
            {
                // A null slope format clears the S entry.
                slopeFormat = value;
                if (slopeFormat != null)
                    cosMeasure[PdfNames.S] = slopeFormat.CosArray;
                else
                    cosMeasure[PdfNames.S] = null;
            }
        }

        //O
        /// <summary>
        /// Gets origin of measurement coordinate system (x = 0, y = 0) in default PDF user space coordinates.
        /// </summary>
        public PdfPoint Origin
        {
            get
            {
                // Stays null when O is missing, is not an array, or does not hold exactly two
                // numbers.
                PdfPoint origin = null;

                PdfCosArray cosArray = cosMeasure[PdfNames.O] as PdfCosArray;
                if (cosArray != null)
                {
                    double[] values = cosArray.ReadArrayData();
                    // Only a two-value array is taken as a point; for example [100 50] gives x =
                    // 100, y = 50.
                    if (values.Length == 2)
                    {
                        origin = new PdfPoint(values[0], values[1]);
                    }
                }

                return origin;
            }
        }

        //CXY
        /// <summary>
        /// Gets or sets optional scale factor that is used to adjust calculations involving x and y distances.
        /// </summary>
        public double CXY
        {
            get
            {
                // Returns 0.0 when CXY is absent.
                double cxy = cosMeasure.GetKeyValueAsNumber("/CXY", 0.0);
                return cxy;
            }
            set
            {
                cosMeasure[PdfNames.CXY] = new PdfCosNumber(value);
            }
        }
    }
}
