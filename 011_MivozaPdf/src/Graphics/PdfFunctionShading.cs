/*
 * Wraps a type 1 (function-based) shading dictionary, whose colors come from a function over a
 * rectangular domain that is optionally mapped by a matrix. Setters write into the base
 * ShadingDictionary, and getters read from it, so the wrapper holds no copy of those values.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.PdfFunctions;

namespace Mivoza.Pdf.Graphics
{
	public class PdfFunctionShading : PdfShading
	{
		private PdfFunction function;
		/// <summary>
		/// Only the shading type is set, so Function stays null until it is assigned.
		/// </summary>
		public PdfFunctionShading()
		{
			this.ShadingDictionary[PdfNames.ShadingType] = new PdfCosNumber(1.0);
		}
		/// <summary>
		/// Rebuilds the function object from the /Function dictionary when that entry is a
		/// dictionary; otherwise Function is null.
		/// </summary>
		internal PdfFunctionShading(PdfCosDictionaryContainer dictionary)
			: base(dictionary)
		{
			var pdfCosDictionary = dictionary[PdfNames.Function] as PdfCosDictionary;
			if (pdfCosDictionary != null)
			{
				this.function = PdfFunction.CreateFromCosFunction(pdfCosDictionary);
			}
		}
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
		/// A two-dimensional domain takes four numbers, so any other length is rejected; null is
		/// written as null under the Domain key.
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
					if (value.Length != 4)
					{
						throw new System.ArgumentOutOfRangeException("Domain", "Domain array must have 4 elements.");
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
		/// Accepts exactly six numbers, the usual PDF affine form; null is written as null under
		/// the key.
		/// </summary>
		public double[] Matrix
		{
			get
			{
				double[] result = null;
				var array = this.ShadingDictionary[PdfNames.Matrix] as PdfCosArray;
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
					if (value.Length != 6)
					{
						throw new System.ArgumentOutOfRangeException("Matrix", "Matrix array must have 6 elements.");
					}
					this.ShadingDictionary[PdfNames.Matrix] = new PdfCosArray(value);
				}
				else
				{
					this.ShadingDictionary[PdfNames.Matrix] = null;
				}
			}
		}
	}
}
