using System;
#if (WINDOWS_PHONE || NETFX_CORE)
using Windows.UI.Xaml.Controls;
#endif
#if (WPF || SILVERLIGHT)
using System.Windows;
using System.Windows.Controls;
#endif

using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Pcl;
using System.ComponentModel;


namespace Mivoza.Pdf.PdfFunctions
{
    /// <summary>
    /// Reperesents stitching PDF function.
    /// </summary>
    public class PdfStitchingFunction : PdfFunction
    {
        //Array of 1-Input functions that comprise of stitching
        protected PdfFunctionCollection functions;

        /// <summary>
        /// Creates new instance of stitching PDF function
        /// </summary>
        internal PdfStitchingFunction(PdfCosDictionary document)
            : base(document)
        {
            var collection = FunctionDictionary[PdfNames.Functions] as PdfCosArray;
            if (collection == null)
            {
                collection = new PdfCosArray();
                FunctionDictionary[PdfNames.Functions] = collection;
            }
            functions = new PdfFunctionCollection(collection);
        }

        /// <summary>
        /// Creates new instance of stitching PDF function
        /// </summary>
        public PdfStitchingFunction()
        {
            PdfCosArray collection = new PdfCosArray();
            FunctionDictionary[PdfNames.Functions] = collection;
            functions = new PdfFunctionCollection(collection);
            FunctionDictionary[PdfNames.FunctionType] = new PdfCosNumber(3);
        }

        /// <summary>
        /// Gets the list of functions included in this stitching
        /// </summary>
        public PdfFunctionCollection Functions
        {
            get { return functions; }
        }

        /// <summary>
        /// Gets or sets the array of values that define boundaries between unit domains
        /// </summary>
        public double[] Bounds
        {
            get
            {
                double[] value = null;
                PdfCosArray cosarray = FunctionDictionary[PdfNames.Bounds] as PdfCosArray;
                if (cosarray != null)
                {
                    value = cosarray.ReadArrayData();
                }
                return value;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("Bounds");
                }
                FunctionDictionary[PdfNames.Bounds] = new PdfCosArray(value);
            }
        }

        /// <summary>
        /// Gets or sets the linear mapping of input value into unit domains
        /// </summary>
        public double[] Encode
        {
            get
            {
                double[] value = null;
                PdfCosArray cosarray = FunctionDictionary[PdfNames.Encode] as PdfCosArray;
                if (cosarray != null)
                {
                    value = cosarray.ReadArrayData();
                }
                return value;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("Encode");
                }
                FunctionDictionary[PdfNames.Encode] = new PdfCosArray(value);
            }
        }

        /// <summary>
        /// Calculates the value of the function for input
        /// </summary>
        /// <param name="input">The input value for the function</param>
        /// <returns>An output values computed by the function</returns>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public override double[] Calculate(double[] input)
        {
            int i;
            int n = functions.Count;
            double[] bounds = this.Bounds;
            double[] domain = this.Domain;
            double left, right;
            double[] encode = this.Encode;

            // If encode is missing return default [0 1 0 1 ...]
            if (encode == null)
            {
                encode = new double[2 * n];
                for (i = 0; i < n; ++i)
                {
                    encode[2 * i] = 0;
                    encode[2 * i + 1] = 1;
                }
            }

            //First clip input to the domain
            input[0] = input[0] > domain[1] ? domain[1] : input[0] < domain[0] ? domain[0] : input[0];

            //Determine activation function
            for (i = 0; i < n - 1; i++)
            {
                if (input[0] < bounds[i])
                {
                    break;
                }
            }

            //Calculate domain boundaries for current activation function
            if (i == 0 && n == 1)
            {
                left = domain[0];
                right = domain[1];
            }
            else if (i == 0)
            {
                left = domain[0];
                right = bounds[0];
            }
            else if (i == n - 1)
            {
                left = bounds[n - 2];
                right = domain[1];
            }
            else
            {
                left = bounds[i - 1];
                right = bounds[i];
            }

            //Map the input to the intervals encode
            input[0] = input[0].Interpolate(left, right, encode[2 * i], encode[2 * i + 1]);

            return functions[i].Calculate(input);
        }
    }
}
