/*
 * Base wrapper that owns the shading's dictionary and its color space, and picks the typed
 * subclass when loading. CreateFromCosDictionary reads ShadingType and hands the same dictionary
 * to the matching subclass constructor. Each subclass then works directly on that dictionary
 * through ShadingDictionary.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Graphics
{
	public class PdfShading
	{
		private PdfCosDictionaryContainer dictionary;
	
		private PdfColorSpace colorSpace;
		/// <summary>
		/// Goes through the ColorSpace setter, so a new shading starts with /ColorSpace already
		/// written as RGB.
		/// </summary>
		internal PdfShading()
		{
			this.dictionary = new PdfCosDictionaryContainer();
			this.ColorSpace = new PdfRgbColorSpace();
		}
		/// <summary>
		/// Assigns the field directly, leaving the loaded /ColorSpace entry untouched; colorSpace
		/// stays null when the entry is absent.
		/// </summary>
		internal PdfShading(PdfCosDictionaryContainer dictionary)
		{
			this.dictionary = dictionary;
			PdfCosObject cosObject = dictionary[PdfNames.ColorSpace];
			if (cosObject != null)
			{
				this.colorSpace = PdfColorSpace.CreateFromCosColorSpace(cosObject);
			}
		}
		internal PdfCosDictionaryContainer ShadingDictionary
		{
			get
			{
				return this.dictionary; 
			}
		}
		public PdfColorSpace ColorSpace
		{
			get
			{
				return this.colorSpace; 
			}
			// Keeps the object and the /ColorSpace entry in step, and refuses null.
			set
			{
				if (value == null)
				{
					throw new System.ArgumentNullException("ColorSpace", "ColorSpace cannot be null.");
				}
				this.colorSpace = value; 
				this.dictionary["/ColorSpace"] = this.colorSpace.CosColorSpace;
			}
		}
		public bool AntiAlias
		{
			get
			{
				// A missing /AntiAlias entry reads as false.
				return this.dictionary.GetKeyValueAsBool("/AntiAlias", false);
			}
			set
			{
				this.dictionary[PdfNames.AntiAlias] = new PdfCosBoolean(value);
			}
		}
		internal static PdfShading CreateFromCosDictionary(PdfCosDictionaryContainer dictionary)
		{
			PdfShading result = null;
			// The number is truncated to int, so 2.0 becomes 2. A missing entry gives 0 and falls
			// to the plain PdfShading case.
			int valueAsInt32 = (int)dictionary.GetKeyValueAsNumber(PdfNames.ShadingType, 0.0);
			switch (valueAsInt32)
			{
			case 1:
			{
				result = new PdfFunctionShading(dictionary);
				break;
			}
			case 2:
			{
				result = new PdfAxialShading(dictionary);
				break;
			}
			case 3:
			{
				result = new PdfRadialShading(dictionary);
				break;
			}
			default:
			{
				result = new PdfShading(dictionary);
				break;
			}
			}
			return result;
		}
	}
}
