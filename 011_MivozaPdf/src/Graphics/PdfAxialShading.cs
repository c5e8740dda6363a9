/*
 * Wraps a type 2 (axial) shading dictionary so callers can read and edit it through typed
 * properties. Every setter writes straight into the shared ShadingDictionary from the PdfShading
 * base, and every getter reads back from it. The only values also kept in fields are the function
 * and the two colors. StartColor and EndColor act on the function: they only work while Function
 * is a PdfExponentialFunction, whose C0 and C1 they fill. A shading can be built fresh with
 * defaults, or loaded from an existing dictionary, which rebuilds the colors from the function
 * when it can.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.PdfFunctions;

namespace Mivoza.Pdf.Graphics
{
	public class PdfAxialShading : PdfShading
	{
		private PdfFunction function;
	
		private PdfColor startColor;
	
		private PdfColor endColor;
		/// <summary>
		/// Builds a black-to-white linear gradient. Function must be assigned before the colors,
		/// because the color setters need an exponential function to write C0 and C1 into. Coords
		/// starts as four zeros, so both points sit at the origin until StartPoint and EndPoint are
		/// set.
		/// </summary>
		public PdfAxialShading()
		{
			this.ShadingDictionary[PdfNames.ShadingType] = new PdfCosNumber(2.0);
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
			this.ShadingDictionary[PdfNames.Coords] = new PdfCosArray(new double[4]);
		}
		/// <summary>
		/// The loading path keeps the given dictionary as it is and rebuilds state from it. Colors
		/// are only recovered when both a color space and an exponential function are present;
		/// otherwise StartColor and EndColor stay null.
		/// </summary>
		internal PdfAxialShading(PdfCosDictionaryContainer dictionary)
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
					// C0 and C1 are the function outputs at the two ends of the domain, so they
					// double as the gradient's end colors.
					this.startColor = this.ColorSpace.CreateColor(exponentialFunction.C0);
					this.endColor = this.ColorSpace.CreateColor(exponentialFunction.C1);
				}
			}
		}
		/// <summary>
		/// Setting a function also stores its FunctionDictionary under /Function, so the object and
		/// the written dictionary stay linked.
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
		/// Reads elements 0 and 1 of Coords, so it expects at least two numbers there, and returns
		/// null when there is no Coords array.
		/// </summary>
		public PdfPoint StartPoint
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
					throw new System.ArgumentNullException("StartPoint cannot be null.");
				}
				// The setter writes into the Coords array that is already present, as the public
				// constructor creates.
				var array = this.ShadingDictionary[PdfNames.Coords] as PdfCosArray;
				array[0] = new PdfCosNumber(value.X);
				array[1] = new PdfCosNumber(value.Y);
			}
		}
		/// <summary>
		/// Uses elements 2 and 3 of Coords, so both getter and setter rely on an array of at least
		/// four numbers.
		/// </summary>
		public PdfPoint EndPoint
		{
			get
			{
				PdfPoint result = null;
				var array = this.ShadingDictionary[PdfNames.Coords] as PdfCosArray;
				if (array != null)
				{
					var numberArray = array.ReadArrayData();
					result = new PdfPoint(numberArray[2], numberArray[3]);
				}
				return result;
			}
			set
			{
				if (value == null)
				{
					throw new System.ArgumentNullException("EndPoint cannot be null.");
				}
				var array = this.ShadingDictionary[PdfNames.Coords] as PdfCosArray;
				array[2] = new PdfCosNumber(value.X);
				array[3] = new PdfCosNumber(value.Y);
			}
		}
		/// <summary>
		/// Only a two-element array is accepted; a null value is written as null under the Domain
		/// key.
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
		/// Changing the color also switches the shading's ColorSpace to the color's own space, so
		/// whichever color is set last decides the space. When the function is not exponential, the
		/// exception is raised after the field and ColorSpace have already been updated.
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
		/// Fills C1, the function's value at the end of the domain, with the color components,
		/// mirroring StartColor.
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
		/// Extend is read as a pair of booleans. An array with fewer than two entries, or a
		/// non-boolean first entry, reads as false.
		/// </summary>
		public bool ExtendStart
		{
			get
			{
				var result = false;
				var array = this.ShadingDictionary.GetKeyValueAsArray("/Extend", null);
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
				// Keeps Extend at two entries so the getters' length check passes afterwards.
				// Example: a missing array becomes [false false] before index 0 is set; a
				// one-entry [true] is padded to [true false].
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
		/// Reads the second Extend entry; for example, [true] has fewer than two entries and so
		/// gives false here.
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
				// Creates or pads the array in the same way as ExtendStart, so that index 1 exists
				// before it is written.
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
