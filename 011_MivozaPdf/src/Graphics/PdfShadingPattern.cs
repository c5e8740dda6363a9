using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Shading pattern.
    /// </summary>
    public class PdfShadingPattern : PdfPattern
    {
        #region Private fields

        private PdfCosDictionaryContainer mContainer;
        private PdfShading mShading;

        #endregion

        #region Construction

        /// <summary>
        /// Initializes a new instance of the PdfShadingPattern class.
        /// </summary>
        public PdfShadingPattern()
        {
            // The dictionary is built once here; Type and PatternType 2 are fixed for every
            // instance, and later setters only add or replace Shading and Matrix.
            mContainer = new PdfCosDictionaryContainer();
            mContainer[PdfNames.Type] = PdfNames.Pattern;
            mContainer[PdfNames.PatternType] = new PdfCosNumber(2);
        }

        /// <summary>
        /// Initializes a new instance of the PdfShadingPattern class.
        /// </summary>
        public PdfShadingPattern(PdfShading shading)
            : this()
        {
            Shading = shading;
        }

        #endregion

        #region Public properties

        /// <summary>
        /// Gets the shading dictionary associated with the pattern.
        /// </summary>
        internal override PdfCosDictionaryContainer PatternDictionary
        {
            get { return (mContainer); }
        }

        /// <summary>
        /// Gets or sets the shading object associated with the pattern.
        /// </summary>
        public PdfShading Shading
        {
            get { return (mShading); }
            set
            {
                // Assigning null removes the reference, so the pattern dictionary never keeps a
                // shading that the property no longer reports.
                mShading = value;
                if (mShading != null)
                {
                    // The entry holds the shading's own object as returned by QuoteOptions;
                    // replacing the shading later replaces this entry too.
                    mContainer[PdfNames.Shading] = mShading.ShadingDictionary;
                }
                else
                {
                    mContainer[PdfNames.Shading] = null;
                }
            }
        }

        /// <summary>
        ///  Gets or sets the pattern matrix.
        ///  A matrix  that shall be concatenated with the matrix in effect at the
        ///  time the pattern dictionary is installed to form the pattern matrix. The pattern matrix is
        ///  established at the time of installation and not modified by the q and Q operators.
        /// </summary>
        public PdfMatrix Matrix
        {
            get
            {
                // Null means no Matrix entry is present, and in PDF an absent entry is read as the
                // identity matrix.
                PdfMatrix matrix = null;
                PdfCosArray cosArray = mContainer[PdfNames.Matrix] as PdfCosArray;
                if (cosArray != null)
                {
                    double[] values = cosArray.ReadArrayData();
                    matrix = new PdfMatrix(values);
                }
                return (matrix);
            }
            set
            {
                PdfCosArray matrixArray = null;
                if (value != null)
                {
                    // PDF stores a matrix as six numbers in the order a b c d e f, which here are
                    // M11 M12 M21 M22 TX TY; for example a translation by 10, 20 is written as [1
                    // 0 0 1 10 20].
                    double[] cosArray = new double[]{value.M11, value.M12, value.M21, value.M22, value.TX, value.TY};
                    matrixArray = new PdfCosArray(cosArray);
                }
                // A null value clears the entry, so setting null restores the identity behaviour
                // rather than storing an empty array.
                mContainer[PdfNames.Matrix] = matrixArray;
            }
        }

        #endregion
    }
}
