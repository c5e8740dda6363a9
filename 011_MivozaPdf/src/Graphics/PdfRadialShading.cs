/*
 * Wraps a type 3 (radial) shading dictionary, blending colors between two circles. Coords holds
 * six numbers: the start circle's center x and y and its radius, then the same three for the end
 * circle. The property pairs read and write these by index. As in the axial shading, StartColor
 * and EndColor require an exponential Function and write its C0 and C1. Every value lives in the
 * shared ShadingDictionary except the function and the two colors.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.PdfFunctions;

namespace Mivoza.Pdf.Graphics
{
	public class PdfRadialShading : PdfShading
	{
		private PdfFunction function;
	
		private PdfColor startColor;
	
		private PdfColor endColor;
		/// <summary>
		/// Builds a black-to-white radial gradient. Function is assigned first because the color
		/// setters need it. Coords is six zeros: two zero-size circles at the origin until the
		/// properties are set.
		/// </summary>
		public PdfRadialShading()
		{
			this.ShadingDictionary[PdfNames.ShadingType] = new PdfCosNumber(3.0);
			this.Function = new PdfExponentialFunction
			{
				Domain = 
				new double[2]
				{
					0.0,
					1.0
				},
				Exponent = 1.0
			};
			this.StartColor = new PdfRgbColor(0, 0, 0);
			this.EndColor = new PdfRgbColor(1, 1, 1);
			this.ShadingDictionary[PdfNames.Coords] = new PdfCosArray(new double[6]);
		}
		/// <summary>
		/// Reconstructs the function from /Function, and the colors from C0 and C1 only when both a
		/// color space and an exponential function exist. Otherwise the colors stay null.
		/// </summary>
		internal PdfRadialShading(PdfCosDictionaryContainer dictionary)
			: base(dictionary)
		{
			var pdfCosDictionary = dictionary[PdfNames.Function] as PdfCosDictionary;
			if (pdfCosDictionary != null)
			{
				this.function = PdfFunction.CreateFromCosFunction(pdfCosDictionary);
			}
			if (this.ColorSpace != null && this.function != null)
			{
				var exponentialFunction = this.function as PdfExponentialFunction;
				if (exponentialFunction != null)
				{
					this.startColor = this.ColorSpace.CreateColor(exponentialFunction.C0);
					this.endColor = this.ColorSpace.CreateColor(exponentialFunction.C1);
				}
			}
		}
		/// <summary>
		/// Also stores the function's dictionary under /Function, so edits made through the
		/// function object show up in the written shading.
		/// </summary>
		public PdfFunction Function
		{
			get
			{
				return this.function; 
			}
			set
			{
				if (value == null)
				{
					throw new System.ArgumentNullException("Function", "Function cannot be null.");
				}
				this.function = value; 
				this.ShadingDictionary[PdfNames.Function] = this.function.FunctionDictionary;
			}
		}
		/// <summary>
		/// Returns null when there is no Coords array, and otherwise reads elements 0 and 1.
		/// </summary>
		public PdfPoint StartCircleCenter
		{
			get
			{
				PdfPoint result = null;
				var array = this.ShadingDictionary[PdfNames.Coords] as PdfCosArray;
				if (array != null)
				{
					var numberArray = array.ReadArrayData();
					result = new PdfPoint(numberArray[0], numberArray[1]);
				}
				return result;
			}
			set
			{
				if (value == null)
				{
					throw new System.ArgumentNullException("StartCircleCenter cannot be null.");
				}
				// Writes into the Coords array that is already present, as created by the public
				// constructor.
				var array = this.ShadingDictionary[PdfNames.Coords] as PdfCosArray;
				array[0] = new PdfCosNumber(value.X);
				array[1] = new PdfCosNumber(value.Y);
			}
		}
		/// <summary>
		/// Reads element 2 of Coords, and returns 0 when there is no array.
		/// </summary>
		public double StartCircleRadius
		{
			get
			{
				double result = 0;
				var array = this.ShadingDictionary[PdfNames.Coords] as PdfCosArray;
				if (array != null)
				{
					var numberArray = array.ReadArrayData();
					result = numberArray[2];
				}
				return result;
			}
			// Negative radii are clamped rather than rejected; for example, -3 is stored as 0.
			set
			{
				if (value < 0)
				{
					value = 0;
				}
				var array = this.ShadingDictionary[PdfNames.Coords] as PdfCosArray;
				array[2] = new PdfCosNumber(value);
			}
		}
		/// <summary>
		/// Reads elements 3 and 4, so Coords is expected to hold at least five numbers.
		/// </summary>
		public PdfPoint EndCircleCenter
		{
			get
			{
				PdfPoint result = null;
				var array = this.ShadingDictionary[PdfNames.Coords] as PdfCosArray;
				if (array != null)
				{
					var numberArray = array.ReadArrayData();
					result = new PdfPoint(numberArray[3], numberArray[4]);
				}
				return result;
			}
			set
			{
				if (value == null)
				{
					throw new System.ArgumentNullException("EndCircleCenter cannot be null.");
				}
				var array = this.ShadingDictionary[PdfNames.Coords] as PdfCosArray;
				array[3] = new PdfCosNumber(value.X);
				array[4] = new PdfCosNumber(value.Y);
			}
		}
		/// <summary>
		/// Reads element 5, the last of the six coordinates. Negative values are clamped to 0 as
		/// with the start radius.
		/// </summary>
		public double EndCircleRadius
		{
			get
			{
				double result = 0;
				var array = this.ShadingDictionary[PdfNames.Coords] as PdfCosArray;
				if (array != null)
				{
					var numberArray = array.ReadArrayData();
					result = numberArray[5];
				}
				return result;
			}
			set
			{
				if (value < 0)
				{
					value = 0;
				}
				var array = this.ShadingDictionary[PdfNames.Coords] as PdfCosArray;
				array[5] = new PdfCosNumber(value);
			}
		}
		/// <summary>
		/// The parameter range of the gradient must be given as two numbers; null is written as
		/// null under the Domain key.
		/// </summary>
		public double[] Domain
		{
			get
			{
				double[] result = null;
				var array = this.ShadingDictionary[PdfNames.Domain] as PdfCosArray;
				if (array != null)
				{
					result = array.ReadArrayData();
				}
				return result;
			}
			set
			{
				if (value != null)
				{
					if (value.Length != 2)
					{
						throw new System.ArgumentOutOfRangeException("Domain", "Domain array must have 2 elements.");
					}
					this.ShadingDictionary[PdfNames.Domain] = new PdfCosArray(value);
				}
				else
				{
					this.ShadingDictionary[PdfNames.Domain] = null;
				}
			}
		}
		/// <summary>
		/// Also switches ColorSpace to the color's space. The exception for a non-exponential
		/// function comes after the field and ColorSpace have changed.
		/// </summary>
		public PdfColor StartColor
		{
			get
			{
				return this.startColor; 
			}
			set
			{
				if (value == null)
				{
					throw new System.ArgumentNullException("StartColor", "StartColor cannot be null.");
				}
				this.startColor = value; 
				this.ColorSpace = this.startColor.ColorSpace;
				var functionExp = this.Function as PdfExponentialFunction;
				if (functionExp == null)
				{
					throw new System.ArgumentException("StartColor can be set only when the shading function is a PdfExponentialFunction object.");
				}
				functionExp.C0 = this.startColor.Components;
			}
		}
		/// <summary>
		/// Writes the color components into C1, the function's value at the end of the domain.
		/// </summary>
		public PdfColor EndColor
		{
			get
			{
				return this.endColor; 
			}
			set
			{
				if (value == null)
				{
					throw new System.ArgumentNullException("EndColor", "EndColor cannot be null.");
				}
				this.endColor = value; 
				this.ColorSpace = this.endColor.ColorSpace;
				var functionExp = this.Function as PdfExponentialFunction;
				if (functionExp == null)
				{
					throw new System.ArgumentException("EndColor can be set only when the shading function is a PdfExponentialFunction object.");
				}
				functionExp.C1 = this.endColor.Components;
			}
		}
		/// <summary>
		/// Returns false unless Extend has at least two entries and the first is a boolean.
		/// </summary>
		public bool ExtendStart
		{
			get
			{
				var result = false;
				var array = this.ShadingDictionary[PdfNames.Extend] as PdfCosArray;
				if (array != null && array.Length >= 2)
				{
					var boolItem = array[0] as PdfCosBoolean;
					if (boolItem != null)
					{
						result = boolItem.Value;
					}
				}
				return result;
			}
			set
			{
				// Creates [false false] when Extend is missing, and pads a one-entry array, so
				// both indices exist after any set.
				var array = this.ShadingDictionary[PdfNames.Extend] as PdfCosArray;
				if (array == null)
				{
					array = new PdfCosArray();
					array.Add(new PdfCosBoolean(false));
					array.Add(new PdfCosBoolean(false));
					this.ShadingDictionary[PdfNames.Extend] = array;
				}
				if (array.Length == 1)
				{
					array.Add(new PdfCosBoolean(false));
				}
				if (array != null)
				{
					array[0] = new PdfCosBoolean(value);
				}
			}
		}
		/// <summary>
		/// Reads the second entry of Extend; a one-entry array reads as false.
		/// </summary>
		public bool ExtendEnd
		{
			get
			{
				var result = false;
				var array = this.ShadingDictionary[PdfNames.Extend] as PdfCosArray;
				if (array != null && array.Length >= 2)
				{
					var boolItem = array[1] as PdfCosBoolean;
					if (boolItem != null)
					{
						result = boolItem.Value;
					}
				}
				return result;
			}
			set
			{
				// Same creation and padding as ExtendStart, then writes index 1.
				var array = this.ShadingDictionary[PdfNames.Extend] as PdfCosArray;
				if (array == null)
				{
					array = new PdfCosArray();
					array.Add(new PdfCosBoolean(false));
					array.Add(new PdfCosBoolean(false));
					this.ShadingDictionary[PdfNames.Extend] = array;
				}
				if (array.Length == 1)
				{
					array.Add(new PdfCosBoolean(false));
				}
				if (array != null)
				{
					array[1] = new PdfCosBoolean(value);
				}
			}
		}
	}
}
