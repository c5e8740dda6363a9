/*
 * Wraps a DeviceN colour-space array and keeps typed wrappers in step with its slots: colorant
 * names at 1, alternate space at 2, tint transform at 3 and optional attributes at 4. Conversions
 * pass the components through the tint transform and then hand the result to the alternate space,
 * either to get RGB bytes or to get device components. When there is a single colorant,
 * ConvertToRgb caches the three RGB bytes for each tint value it sees, so later calls with that
 * value skip both the transform and the alternate conversion.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Mivoza.Pdf.PdfFunctions;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents the DeviceN colorspace in the PDF document.
    /// </summary>
    public class PdfDeviceNColorSpace : PdfColorSpace
    {
        PdfFunction tintTransform; //tint transform function
        PdfDeviceNColorantNameCollection colorantNames; //colorant name collection.
        PdfColorSpace alternateColorSpace; //alternate colorspace
        /// <summary>
        /// Stays null when the array has only four entries or when slot 4 is not a dictionary.
        /// </summary>
        PdfDeviceNAttributes attributes; //colorspace attributes dict.

        /// <summary>
        /// Maps one tint value to its three RGB bytes. It is filled only for one-component colours,
        /// and entries are never removed.
        /// </summary>
        Dictionary<double, byte[]> rgbCache;

        internal PdfDeviceNColorSpace(PdfCosArray cosArray) : base(cosArray)
        {
            PdfCosArray colorantArray = CosArray[1] as PdfCosArray;
            this.colorantNames = new PdfDeviceNColorantNameCollection(colorantArray);
            PdfCosObject alternateObject = CosArray.GetElement(2);
            this.alternateColorSpace = PdfColorSpace.CreateFromCosColorSpace(alternateObject);
            // If slot 3 is not a dictionary, tintTransform is left null.
            PdfCosDictionary functionDictionary = CosArray[3] as PdfCosDictionary;
            if (functionDictionary != null)
            {
                this.tintTransform = PdfFunction.CreateFromCosFunction(functionDictionary);
            }
            // The attributes slot is optional, so its index is checked against the array length
            // before it is read.
            if (CosArray.Length > 4)
            {
                PdfCosDictionary attributesDictionary = CosArray[4] as PdfCosDictionary;
                if (attributesDictionary != null)
                {
                    this.attributes = new PdfDeviceNAttributes(attributesDictionary);
                }
            }
            this.type = PdfColorSpaceType.DeviceN;
            this.strokeOperator = "SCN";
            this.fillOperator = "scn";
            this.rgbCache = new Dictionary<double, byte[]>();
        }

        /// <summary>
        /// Initializes a new instance of the Mivoza.Pdf.Graphics.PdfDeviceNColorSpace class using default values.
        /// </summary>
        public PdfDeviceNColorSpace() : base(new PdfCosArray())
        {
            // The order of these Add calls fixes slots 0 to 3, which the property setters later
            // overwrite by index.
            this.CosArray.Add(new PdfCosName("/DeviceN"));
            PdfCosArray colorantArray = new PdfCosArray();
            CosArray.Add(colorantArray);
            // The names array starts empty, so ColorComponentCount is 0 until colorants are added.
            this.colorantNames = new PdfDeviceNColorantNameCollection(colorantArray);
            this.alternateColorSpace = new PdfCmykColorSpace();
            CosArray.Add(this.alternateColorSpace.CosColorSpace);
            this.tintTransform = new PdfPostScriptFunction();
            this.tintTransform.Domain = new double[] { 0, 1 };
            // The Range has four pairs of 0..1, one pair per component of the CMYK alternate
            // chosen above.
            this.tintTransform.Range = new double[] { 0, 1, 0, 1, 0, 1, 0, 1 };
            
            // {dup dup dup}
            (this.tintTransform as PdfPostScriptFunction).PostScript = new byte[] { 123, 100, 117, 112, 32, 100, 117, 112, 32, 100, 117, 112, 125 }; 
            CosArray.Add(this.tintTransform.FunctionDictionary);
            this.type = PdfColorSpaceType.DeviceN;
            this.strokeOperator = "SCN";
            this.fillOperator = "scn";
            this.rgbCache = new Dictionary<double, byte[]>();
        }

        /// <summary>
        /// Every slot read and write in this class goes through this array view of the underlying
        /// colour-space object.
        /// </summary>
        internal PdfCosArray CosArray
        {
            get
            {
                return this.CosColorSpace as PdfCosArray;
            }
        }

        /// <summary>
        /// Gets or sets the tint transform function. The function is used to translate color components from DeviceN colospace to alternate colorspace.
        /// </summary>
        public PdfFunction TintTransform
        {
            get
            {
                return this.tintTransform;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("TintTransform", "TintTransform cannot be null");
                }
                this.tintTransform = value;
                // Slot 3 is replaced as well, so the written array matches the field.
                CosArray[3] = this.tintTransform.FunctionDictionary;
            }
        }

        /// <summary>
        /// Gets the colorant names collection.
        /// </summary>
        public PdfDeviceNColorantNameCollection ColorantNames
        {
            get
            {
                return this.colorantNames;
            }
        }

        /// <summary>
        /// Gets or sets the alternateColorSpace.
        /// </summary>
        public PdfColorSpace AlternateColorSpace
        {
            get
            {
                return this.alternateColorSpace;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("AlternateColorSpace", "AlternateColorSpace cannot be null");
                }
                this.alternateColorSpace = value;
                CosArray[2] = this.alternateColorSpace.CosColorSpace;
            }
        }

        /// <summary>
        /// Gets or sets the optional colorspace attributes.
        /// </summary>
        public PdfDeviceNAttributes Attributes
        {
            get
            {
                return this.attributes;
            }
            set
            {
                // Clearing removes the fifth slot only when it exists; a non-null value is then
                // written into slot 4.
                if (value == null && CosArray.Length == 5)
                {
                    CosArray.RemoveAt(4);
                }
                this.attributes = value;
                if (this.attributes != null)
                {
                    CosArray[4] = this.attributes.CosDictionary;
                }
            }
        }

        /// <summary>
        /// Gets the number of components contained in the color space.
        /// </summary>
        public override int ColorComponentCount
        {
            get
            {
                // The count is the number of colorant names, not the alternate space's component
                // count.
                return this.colorantNames.Count; 
            }
        }

        internal override PdfColorSpaceType DeviceType
        {
            get
            {
                // Reports the alternate space's device type, because that is the space the
                // components end up in.
                return this.alternateColorSpace.DeviceType;
            }
        }

        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]        
        public override void ConvertToRgb(double[] color, int colorOffset, byte[] rgb, int rgbOffset)
        {
            // Slicing lets the tint transform see this colour's components starting at index 0.
            color = SliceComponents(color, colorOffset);
            // Colours with more than one component bypass the cache, because the cache key is a
            // single double.
            if (color.Length > 1)
            {
                double[] alternateColor = tintTransform.Calculate(color);
                alternateColorSpace.ConvertToRgb(alternateColor, 0, rgb, rgbOffset);
                return;
            }
            // For example, the first call with tint 0.5 runs the transform and the alternate
            // conversion and stores the resulting bytes; a later 0.5 only copies those three
            // bytes.
            if (rgbCache.ContainsKey(color[0]))
            {
                byte[] cachedRgb = rgbCache[color[0]];
                for (int i = 0; i < 3; i++)
                {
                    rgb[rgbOffset + i] = cachedRgb[i];
                }
                return;
            }
            double[] convertedColor = tintTransform.Calculate(color);
            alternateColorSpace.ConvertToRgb(convertedColor, 0, rgb, rgbOffset);  
            // The bytes are copied out because rgb is the caller's buffer and may be overwritten
            // later.
            byte[] newRgb = new byte[3];
            for (int i = 0; i < 3; i++)
            {
                newRgb[i] = rgb[rgbOffset + i];
            }
            rgbCache[color[0]] = newRgb;
        }

        internal override void ToDeviceComponents(double[] components, int offset, 
double[] target, int targetOffset)
        {
            components = SliceComponents(components, offset);
            // The alternate space writes its own number of components into target, for example
            // four values for a CMYK alternate.
            double[] alternateColor = this.tintTransform.Calculate(components);
            this.alternateColorSpace.ToDeviceComponents(alternateColor, 0, target, targetOffset);
        }

        internal override PdfColor CreateColor(double[] components)
        {
            PdfDeviceNColor color = new PdfDeviceNColor(this);
            // Exactly ColorComponentCount values are copied, so Array.Copy throws if components is
            // shorter than that.
            color.ColorComponents = new double[this.ColorComponentCount];
            Array.Copy(components, color.ColorComponents, color.ColorComponents.Length);
            return color;
        }

        private double[] SliceComponents(double[] values, int offset)
        {
            // With offset 0 the array is returned as is, including any values past the colorant
            // count.
            if (offset == 0)
            {
                return values;
            }
            // For example, with two colorants and offset 4, the result holds values[4] and
            // values[5].
            double[] result = new double[this.ColorComponentCount];
            Array.Copy(values, offset, result, 0, result.Length);
            return result;
        }
    }
}
