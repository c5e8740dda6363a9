using System;
#if (WINDOWS_PHONE || NETFX_CORE)
using Windows.UI.Xaml.Controls;
#endif
#if (WPF || SILVERLIGHT)
using System.Windows;
using System.Windows.Controls;
#endif

using System.Linq;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;
using System.IO;
using System.ComponentModel;

namespace Mivoza.Pdf.PdfFunctions
{
    /// <summary>
    /// Represents sample PDF function.
    /// </summary>
    public class PdfSampleFunction : PdfFunction
    {
        private double[] sample; //Pre calculated samples

        /// <summary>
        /// Creates new instance of sample PDF function
        /// </summary>
        internal PdfSampleFunction(PdfCosDictionary document)
            : base(document)
        { }

        /// <summary>
        /// Creates new instance of sample PDF function
        /// </summary>
        public PdfSampleFunction()
        {
            FunctionDictionary[PdfNames.FunctionType] = new PdfCosNumber(0);
        }

        /// <summary>
        /// Creates new instance of sample PDF function
        /// </summary>
        public PdfSampleFunction(int[] size, int bitsPerSample, PdfFunctionInterpolationMode interpolationMode, double[] encode, double[] decode, byte[] samples)
            : this()
        {
            this.Size = size;
            this.BitsPerSample = bitsPerSample;
            this.InterpolationMode = interpolationMode;
            this.Encode = encode;
            this.Decode = decode;
            this.Samples = samples;
        }

        /// <summary>
        /// Gets or sets sampled values
        /// </summary>
        public byte[] Samples
        {
            get { return (FunctionDictionary as PdfCosStream).Stream; }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("Samples");
                }
                (FunctionDictionary as PdfCosStream).Stream = value;
            }
        }

        /// <summary>
        /// Gets or sets number of samples in each input dimension
        /// </summary>
        public int[] Size
        {
            get
            {
                int[] value = null;
                PdfCosArray cosarray = FunctionDictionary[PdfNames.Size] as PdfCosArray;
                if (cosarray != null)
                {
                    value = cosarray.ToIntArray();
                }
                return value;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("Size");
                }
                FunctionDictionary[PdfNames.Size] = new PdfCosArray(value);
            }
        }

        /// <summary>
        /// Gets or sets optional array of numbers that controls interpretation
        /// of input values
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
                if (value != null)
                {
                    FunctionDictionary[PdfNames.Encode] = new PdfCosArray(value);
                }
                else
                {
                    FunctionDictionary[PdfNames.Encode] = null;
                }
            }
        }

        /// <summary>
        /// Gets or sets optional array of numbers that controls interpretation
        /// of the values returned by the function
        /// </summary>
        public double[] Decode
        {
            get
            {
                double[] value = null;
                PdfCosArray cosarray = FunctionDictionary[PdfNames.Decode] as PdfCosArray;
                if (cosarray != null)
                {
                    value = cosarray.ReadArrayData();
                }
                return value;
            }
            set
            {
                if (value != null)
                {
                    FunctionDictionary[PdfNames.Decode] = new PdfCosArray(value);
                }
                else
                {
                    FunctionDictionary[PdfNames.Decode] = null;
                }
            }
        }

        /// <summary>
        /// The number of bits used to represent each sample. (If the function
        /// has multiple output values, each one occupies BitsPerSample bits.)
        /// </summary>
        public int BitsPerSample
        {
            get { return FunctionDictionary.GetKeyValueAsInteger("/BitsPerSample", 0); }
            set
            {
                FunctionDictionary[PdfNames.BitsPerSample] = new PdfCosNumber(value);
            }
        }

        /// <summary>
        /// Gets or sets interpolation mode.
        /// 
        /// 1 - Piecewise linear interpolation of each table enty
        /// 
        /// 3 - Cubic intpolation of each table entry
        /// </summary>
        public PdfFunctionInterpolationMode InterpolationMode
        {
            get { return (PdfFunctionInterpolationMode)FunctionDictionary.GetKeyValueAsInteger("/Order", 1); }
            set
            {
                FunctionDictionary[PdfNames.Order] = new PdfCosNumber((int)value);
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
            // Precalculate samples if needed
            if (sample == null)
            {
                PrecalculateSamples();
            }

            // Programming convenience constants,variables and arrays
            int[] e0 = new int[32];
            int[] e1 = new int[32];
            int[] buffer = new int[32];
            double[] e = new double[32];
            double temp;
            int i;

            // Shortcut to function parameters
            int[] size = this.Size; //Samples array dimensions
            int m = this.InputCount; //Function dimensions
            int n = this.OutputCount; //Range dimensions
            double[] output = new double[n]; //Return value out of the function

            // Domain defines valid input range for the function
            double[] Domain = this.Domain;

            // Range defines valid output range for the functions
            double[] range = this.Range;

            // Encode maps input value to positions in the index gird.
            double[] encode = this.Encode;

            // If encode is missing return default [0 Size[i] - 1 0 Size[i] - 1 ...]
            if (encode == null)
            {
                encode = new double[2 * m];
                for (i = 0; i < m; ++i)
                {
                    encode[2 * i] = 0;
                    encode[2 * i + 1] = size[i] - 1;
                }
            }

            // Decode maps function output to desired range.
            double[] decode = this.Decode;

            // If decode is missing return range
            if (decode == null)
            {
                decode = new double[2 * n];
                for (i = 0; i < n; ++i)
                {
                    decode[2 * i] = range[2 * i];
                    decode[2 * i + 1] = range[2 * i + 1];
                }
            }

            ////////////////////////////////////////////
            //STEP 1. Map the input to the sample grid//
            ////////////////////////////////////////////

            for (i = 0; i < m; ++i)
            {
                //First clip input to the domain
                temp = input[i] > Domain[2 * i + 1] ? Domain[2 * i + 1] : input[i] < Domain[2 * i] ? Domain[2 * i] : input[i];
                //Map input to encode
                temp = temp.Interpolate(Domain[2 * i], Domain[2 * i + 1], encode[2 * i], encode[2 * i + 1]);
                //Limit to sample boundaries
                e[i] = temp > size[i] - 1 ? size[i] - 1 : temp < 0 ? 0 : temp;
                e0[i] = (int)System.Math.Floor(e[i]);
                e1[i] = (int)System.Math.Ceiling(e[i]);
                e[i] = e[i] - e0[i];
            }

            /////////////////////////////////////
            //STEP 2. Interpolate output values//
            /////////////////////////////////////

            // Extract base-points from sampled table for each output value
            // This is what 'sampled' function definition is all about

            // Calculate constant part of Matrix row/col
            buffer[0] = n;
            for (i = 1; i < m; i++)
            {
                buffer[i] = buffer[i - 1] * size[i - 1];
            }

            for (i = 0; i < n; i++)
            {
                if (m == 1)
                {
                    double c0 = sample[e0[0] * n + i];
                    double c1 = sample[e1[0] * n + i];

                    //Interpolate sampled values to get output
                    double ret = (c0 + ((c1 - c0) * e[0]));

                    //Map the parametric values to the inverval [0,1]
                    output[i] = ret.Interpolate(0, 1, decode[2 * i], decode[2 * i + 1]);
                    //Bring value back into range
                    output[i] = output[i] > range[2 * i + 1] ? range[2 * i + 1] : output[i] < range[2 * i] ? range[2 * i] : output[i];
                }
                else if (m == 2)
                {
                    // Angular function, optimized for performance no loops, 4 vertices
                    int row = n;
                    int block = row * size[0];

                    // Edge base-points
                    double v00 = sample[e0[0] * row + e0[1] * block + i];
                    double v01 = sample[e1[0] * row + e0[1] * block + i];
                    double v10 = sample[e0[0] * row + e1[1] * block + i];
                    double v11 = sample[e1[0] * row + e1[1] * block + i];

                    // Interpolate edge
                    double vz = v00 + ((v01 - v00) * e[0]);
                    double vn = v10 + ((v11 - v10) * e[0]);

                    // Interpolate point
                    temp = vz + ((vn - vz) * e[1]);

                    // Scale point value to decode range
                    // Assumes interpolated value is still in [0,1] range
                    output[i] = temp.Interpolate(0, 1, decode[2 * i], decode[2 * i + 1]);
                    //Bring value back into range
                    output[i] = output[i] > range[2 * i + 1] ? range[2 * i + 1] : output[i] < range[2 * i] ? range[2 * i] : output[i];
                }
                else
                {
                    // For functions with more then 2 input parameters
                    // we need recursive interpolation with loop.
                    temp = FunctionBranchValue(sample, buffer, e0, e1, e, m - 1, i);

                    // Scale point value to decode range
                    // Assumes interpolated value is still in [0,1] range
                    output[i] = temp.Interpolate(0, 1, decode[2 * i], decode[2 * i + 1]);
                    //Bring value back into range
                    output[i] = output[i] > range[2 * i + 1] ? range[2 * i + 1] : output[i] < range[2 * i] ? range[2 * i] : output[i];
                }
            }
            // Return result
            return output;
        }

        //Calculate branch sample interpolated values
        private double FunctionBranchValue(double[] sampled, int[] constVector, int[] e1, int[] e2, double[] currentVector, int index, int offset)
        {
            double a, b;
            int i1 = e1[index] * constVector[index] + offset;
            int i2 = e2[index] * constVector[index] + offset;
            if (index == 0)
            {
                //Base cube
                a = sampled[i1];
                b = sampled[i2];
            }
            else
            {
                //Inner cube
                a = FunctionBranchValue(sampled, constVector, e1, e2, currentVector, index - 1, i1);
                b = FunctionBranchValue(sampled, constVector, e1, e2, currentVector, index - 1, i2);
            }
            return (a + ((b - a) * currentVector[index]));
        }


        //Calculate all sample values to double numbers
        private void PrecalculateSamples()
        {
            int i = 0;
            int count = this.OutputCount;
            int m = InputCount;
            int[] size = this.Size;

            if (size == null || size.Length < m)
            {
                throw new InvalidOperationException("Sampled function Size array does not match the function domain");
            }

            //Calculate total number of samples
            long total = count;
            if (total < 0)
            {
                throw new InvalidOperationException("Sampled function has an invalid number of output values");
            }
            for (i = 0; i < m; ++i)
            {
                if (size[i] < 1)
                {
                    throw new InvalidOperationException("Sampled function Size entries must be positive");
                }
                total *= size[i];
                if (total > int.MaxValue)
                {
                    throw new InvalidOperationException("Sampled function contains too many samples");
                }
            }

            // Create BitStreamReader to read variable size values from stream
            var sampleStream = (FunctionDictionary as PdfCosStream).DecodedStream;

            // Read pre-calculated samples
            int bits = this.BitsPerSample;

            // The sample table can not be larger than the data that holds it
            if (sampleStream.CanSeek && total * bits > (sampleStream.Length - sampleStream.Position) * 8)
            {
                throw new InvalidOperationException("Sampled function data is shorter than its sample table");
            }
            count = (int)total;

            //Create pre-calculated samples
            sample = new double[count];

            BitStreamReader reader = new BitStreamReader(sampleStream);
            double value = 0;

            //Following variables will hold 32bit and 24 bit values
            uint value32unsigned = 0;

            //Read each sample
            for (i = 0; i < count; i++)
            {
                switch (bits)
                {
                    case 1: // 1 bit sample
                        {
                            value = reader.ReadBits(1);
                            break;
                        }
                    case 2: // 2 bits sample
                        {
                            value = reader.ReadBits(2) / 3d;
                            break;
                        }
                    case 4: // 4 bits sample
                        {
                            value = reader.ReadBits(4) / 15d;
                            break;
                        }
                    case 8: // 8 bits sample
                        {
                            value = sampleStream.ReadByte() / 255d;
                            break;
                        }
                    case 12: // 12 bits sample
                        {
                            value = reader.ReadBits(12) / 4095d;
                            break;
                        }
                    case 16: // 2 bytes sample
                        {
                            value32unsigned = (uint)(sampleStream.ReadByte() << 8);
                            value32unsigned = value32unsigned | (uint)sampleStream.ReadByte();
                            value = (double)value32unsigned / 65535;
                            break;
                        }
                    case 24: // 3 bytes sample
                        {
                            value32unsigned = (uint)(sampleStream.ReadByte() << 16);
                            value32unsigned = value32unsigned | (uint)(sampleStream.ReadByte() << 8);
                            value32unsigned = value32unsigned | (uint)sampleStream.ReadByte();
                            value = (double)value32unsigned / 16777215;
                            break;
                        }
                    case 32: // 4 bytes (int) sample
                        {
                            value32unsigned = (uint)(sampleStream.ReadByte() << 24);
                            value32unsigned = value32unsigned | (uint)(sampleStream.ReadByte() << 16);
                            value32unsigned = value32unsigned | (uint)(sampleStream.ReadByte() << 8);
                            value32unsigned = value32unsigned | (uint)sampleStream.ReadByte();
                            value = (double)value32unsigned / 4294967295;
                            break;
                        }
                }
                sample[i] = value;
            }
        }
    }
}
