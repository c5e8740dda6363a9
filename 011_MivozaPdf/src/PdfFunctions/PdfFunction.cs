/*
 * Wraps PDF function dictionaries. The abstract base reads and writes Domain and Range directly in
 * the COS dictionary, and a factory picks a subclass by /FunctionType. The exponential subclass
 * keeps C0, C1 and N in the same dictionary. It evaluates by clamping the input to the domain,
 * raising it to N, interpolating between C0 and C1 and clamping to the range. The collection keeps
 * its list of wrappers in step with a COS array, mirroring inserts, replacements, removals and
 * clears onto that array. Each property read parses the array again from the dictionary, so there
 * is no cached copy.
 */
using System.ComponentModel;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.PdfFunctions
{
    public abstract class PdfFunction
    {
        /// <summary>
        /// All state lives in this dictionary; every property reads or writes it directly.
        /// </summary>
        private PdfCosDictionary functionDictionary;

        internal PdfFunction(PdfCosDictionary functionDictionary)
        {
            this.functionDictionary = functionDictionary;
        }

        /// <summary>
        /// A new function starts from an empty dictionary container; subclasses write
        /// /FunctionType.
        /// </summary>
        public PdfFunction()
        {
            functionDictionary = new PdfCosDictionaryContainer();
        }

        internal PdfCosDictionary FunctionDictionary
        {
            get { return functionDictionary; }
            set { functionDictionary = value; }
        }

        /// <summary>
        /// Domain holds a min/max pair per input, so there are two entries per input; a missing
        /// Domain counts as zero inputs.
        /// </summary>
        internal int InputCount
        {
            get
            {
                if (Domain == null)
                {
                    return 0;
                }
                return (Domain.Length/2);
            }
        }

        /// <summary>
        /// Outputs use the same pairing; subclasses may supply a count when Range is absent.
        /// </summary>
        internal virtual int OutputCount
        {
            get
            {
                if (Range == null)
                {
                    return 0;
                }
                return (Range.Length/2);
            }
        }

        /// <summary>
        ///     Gets or sets an array of 2×m numbers specifying the linear mapping of 
        ///     input values into the domain of the function's output values, where m is the 
        ///     number of input values.
        /// </summary>
        public double[] Domain
        {
            get
            {
                double[] values = null;
                var array = FunctionDictionary[Core.PdfNames.Domain] as PdfCosArray;
                if (array != null)
                {
                    values = array.ReadArrayData();
                }
                return values;
            }
            set
            {
                // Domain cannot be cleared through this setter: null throws, unlike Range.
                if (value == null)
                {
                    throw new System.ArgumentNullException("Domain");
                }
                FunctionDictionary[Core.PdfNames.Domain] = new PdfCosArray(value);
            }
        }

        /// <summary>
        ///     Gets or sets an array of 2×n numbers specifying the linear mapping of 
        ///     output values into the range of the function, where n is the number of 
        ///     output values.
        /// </summary>
        public double[] Range
        {
            get
            {
                double[] values = null;
                var array = FunctionDictionary[Core.PdfNames.Range] as PdfCosArray;
                if (array != null)
                {
                    values = array.ReadArrayData();
                }
                return values;
            }
            set
            {
                // Unlike Domain, null is accepted and stored as null under /Range.
                if (value != null)
                {
                    FunctionDictionary[Core.PdfNames.Range] = new PdfCosArray(value);
                }
                else
                {
                    FunctionDictionary[Core.PdfNames.Range] = null;
                }
            }
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public static PdfFunction CreateFromCosFunction(PdfCosDictionary cosFunction)
        {
            PdfFunction function = null;
            // A missing /FunctionType reads as -1. That value, and any type other than 0, 2, 3 or
            // 4, returns null, so callers must handle null.
            var functionType = cosFunction.GetKeyValueAsInteger("/FunctionType", -1);
            switch (functionType)
            {
                case 0:
                    function = new PdfSampleFunction(cosFunction);
                    break;
                case 2:
                    function = new PdfExponentialFunction(cosFunction);
                    break;
                case 3:
                    function = new PdfStitchingFunction(cosFunction);
                    break;
                case 4:
                    function = new PdfPostScriptFunction(cosFunction);
                    break;
            }

            return function;
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public abstract double[] Calculate(double[] input);
    }

    public class PdfExponentialFunction : PdfFunction
    {
        /// <summary>
        /// Wraps a dictionary as read, without writing /FunctionType.
        /// </summary>
        internal PdfExponentialFunction(PdfCosDictionary functionDictionary) : base(functionDictionary) {}

        public PdfExponentialFunction()
        {
            FunctionDictionary[Core.PdfNames.FunctionType] = new PdfCosNumber(2);
        }

        /// <summary>
        /// Builds a four-output ramp: domain 0..1, four 0..1 ranges, N = 1, C0 all zeros and C1
        /// left unset. Calculate therefore treats C1 as all ones, and each output equals the
        /// clamped input.
        /// </summary>
        internal PdfExponentialFunction(bool defaults) : this()
        {
            Domain = new double[] { 0, 1 };
            Range = new double[] { 0, 1, 0, 1, 0, 1, 0, 1 };
            Exponent = 1;
            C0 = new double[4];
            FunctionDictionary[Core.PdfNames.FunctionType] = new PdfCosNumber(2);
        }

        /// <summary>
        ///     Initializes new instance of PdfExponentialFunction class.
        /// </summary>
        public PdfExponentialFunction(double[] c0, double[] c1, int exponent)
        {
            // A null c0 or c1 reads back as null, and Calculate then uses its defaults.
            C0 = c0;
            C1 = c1;
            Exponent = exponent;
            FunctionDictionary[Core.PdfNames.FunctionType] = new PdfCosNumber(2);
        }

        public double[] C0
        {
            get
            {
                double[] values = null;
                var array = FunctionDictionary[Core.PdfNames.C0] as PdfCosArray;
                if (array != null)
                {
                    values = array.ReadArrayData();
                }
                return values;
            }
            set
            {
                if (value != null)
                {
                    FunctionDictionary[Core.PdfNames.C0] = new PdfCosArray(value);
                }
                else
                {
                    FunctionDictionary[Core.PdfNames.C0] = null;
                }
            }
        }

        public double[] C1
        {
            get
            {
                double[] values = null;
                var array = FunctionDictionary[Core.PdfNames.C1] as PdfCosArray;
                if (array != null)
                {
                    values = array.ReadArrayData();
                }
                return values;
            }
            set
            {
                if (value != null)
                {
                    FunctionDictionary[Core.PdfNames.C1] = new PdfCosArray(value);
                }
                else
                {
                    FunctionDictionary[Core.PdfNames.C1] = null;
                }
            }
        }

        public double Exponent
        {
            // A missing /N reads as 0, which makes the factor x^0 = 1 in Calculate, so each output
            // equals C1.
            get { return FunctionDictionary.GetKeyValueAsNumber("/N", 0); }
            set { FunctionDictionary[Core.PdfNames.N] = new PdfCosNumber(value); }
        }

        /// <summary>
        /// Without Range, the count comes from C0's length, then from C1's, and is 1 if neither is
        /// set.
        /// </summary>
        internal override int OutputCount
        {
            get
            {
                var count = base.OutputCount;
                if (count == 0)
                {
                    var c0 = C0;
                    if (c0 != null)
                    {
                        count = c0.Length;
                    }
                    else
                    {
                        var c1 = C1;
                        if (c1 != null)
                        {
                            count = c1.Length;
                        }
                        else
                        {
                            count = 1;
                        }
                    }
                }
                return count;
            }
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public override double[] Calculate(double[] input)
        {
            // Missing C0 defaults to all zeros, a missing C1 to all ones and a missing Range to 0 to 1 per output.
            var outputCount = OutputCount;
            var c0 = C0;
            if (c0 == null)
            {
                c0 = new double[outputCount];
            }

            var c1 = C1;
            if (c1 == null)
            {
                c1 = new double[outputCount];
                for (var index = 0; index < c1.Length; index++)
                {
                    c1[index] = 1;
                }
            }

            var range = Range;
            if (range == null)
            {
                range = new double[2*outputCount];
                for (var index = 0; index < range.Length; index += 2)
                {
                    range[index] = 0;
                    range[index + 1] = 1;
                }
            }

            // Domain is required here, and only input[0] is read because this function type takes
            // one input.
            var domain = Domain;
            var exponent = Exponent;
            // Clamps the input to [domain[0], domain[1]]; e.g. input 1.5 with domain 0..1 becomes
            // 1.
            var x = (input[0] > domain[1]) ? domain[1] : ((input[0] < domain[0]) ? domain[0] : input[0]);
            var factor = System.Math.Pow(x, exponent);
            var output = new double[outputCount];
            for (var outputIndex = 0; outputIndex < outputCount; outputIndex++)
            {
                // Interpolates by x^N, then clamps to this output's range pair; e.g. C0 0, C1 10,
                // N 2 and x 0.5 give 0 + 0.25 × 10 = 2.5.
                output[outputIndex] = c0[outputIndex] + factor*(c1[outputIndex] - c0[outputIndex]);
                output[outputIndex] = (output[outputIndex] > range[2*outputIndex + 1])
                    ? range[2*outputIndex + 1]
                    : ((output[outputIndex] < range[2*outputIndex]) ? range[2*outputIndex] : output[outputIndex]);
            }

            return output;
        }
    }

    /// <summary>
    ///     Represents collection of PdfFunction objects. 
    ///     Collection supports any operations typical for .NET Collection plus creation of collection objects.
    /// </summary>
    public class PdfFunctionCollection : System.Collections.ObjectModel.Collection<PdfFunction>
    {
        /// <summary>
        /// The COS array that the wrappers mirror; changes made through the collection are written
        /// to it.
        /// </summary>
        private PdfCosArray cosArray;

        internal PdfFunctionCollection(PdfCosArray cosArray)
        {
            this.cosArray = cosArray;
            // When an entry is not already a container, GetElement is tried, and any dictionary it
            // returns is converted with AsContainer before the factory builds the wrapper.
            for (var index = 0; index < cosArray.Length; index++)
            {
                var container = cosArray[index] as PdfCosDictionaryContainer;
                if (container == null)
                {
                    var dictionary = cosArray.GetElement(index) as PdfCosDictionary;
                    if (dictionary != null)
                    {
                        container = dictionary.AsContainer();
                    }
                }

                if (container != null)
                {
                    var function = PdfFunction.CreateFromCosFunction(container);
                    // base.InsertItem bypasses this class's override, so loading does not write
                    // the dictionaries back into the array they came from.
                    base.InsertItem(Count, function);
                }
            }
        }

        protected override void InsertItem(int index, PdfFunction newItem)
        {
            base.InsertItem(index, newItem);
            // The dictionary is inserted only if the array does not already hold it, so adding the
            // same function twice leaves a single COS entry.
            if (cosArray.IndexOf(newItem.FunctionDictionary) == -1)
            {
                cosArray.Insert(index, newItem.FunctionDictionary);
            }
        }

        protected override void SetItem(int index, PdfFunction newItem)
        {
            base.SetItem(index, newItem);
            // A replacement writes the new dictionary at the same position in the array.
            cosArray[index] = newItem.FunctionDictionary;
        }

        protected override void RemoveItem(int index)
        {
            // The item is captured before removal so its dictionary can be found; the array entry
            // is then removed by that dictionary, not by index.
            var removed = this[index];
            base.RemoveItem(index);
            cosArray.Remove(removed.FunctionDictionary);
        }

        protected override void ClearItems()
        {
            // Clearing empties both the list and the COS array.
            base.ClearItems();
            cosArray.Clear();
        }
    }
}
