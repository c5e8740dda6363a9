using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents the ICCBased colorspace in the PDF document.
    /// </summary>
    public class PdfIccColorSpace : PdfColorSpace
    {
        PdfColorSpace alternateColorSpace; //alternate color space

        internal PdfIccColorSpace(PdfCosArray cosArray) : base(cosArray)
        {
            // Entry 1 of the array must be the ICC profile stream; every member reads it from
            // there.
            PdfCosStream profileStream = CosArray[1] as PdfCosStream;

            PdfCosObject alternateObject = profileStream[PdfNames.Alternate];
            if (alternateObject != null)
            {
                this.alternateColorSpace = PdfColorSpace.CreateFromCosColorSpace(alternateObject);
            }

            // Without /Alternate, a device space is chosen from /N: 1 gives gray, 3 RGB, 4 CMYK.
            // Any other N leaves it null.
            if (alternateColorSpace == null)
            {
                switch (profileStream.GetKeyValueAsInteger("/N", 0))
                {
                    case 1: alternateColorSpace = new PdfGrayColorSpace(); break;
                    case 3: alternateColorSpace = new PdfRgbColorSpace(); break;
                    case 4: alternateColorSpace = new PdfCmykColorSpace(); break;
                }
            }

            this.type = PdfColorSpaceType.IccBased;
            this.strokeOperator = "SCN";
            this.fillOperator = "scn";
            
        }
        /// <summary>
        /// Initializes a new instance of the Mivoza.Pdf.Graphics.PdfIccColorSpace class using default values.
        /// </summary>
        /// <remarks>The default number of color components is 3.</remarks>
        public PdfIccColorSpace() : base(new PdfCosArray())
        {
            this.CosArray.Add(new PdfCosName("/ICCBased"));
            PdfCosStream profileStream = new PdfCosStream();
            // The stream must be added before AlternateColorSpace and ColorComponents are set,
            // because their setters read entry 1.
            this.CosArray.Add(profileStream);            
            this.AlternateColorSpace = new PdfRgbColorSpace();
            this.ColorComponents = 3;
            
            this.type = PdfColorSpaceType.IccBased;
            this.strokeOperator = "SCN";
            this.fillOperator = "scn";
        }

        internal PdfCosArray CosArray
        {
            get
            {
                return CosColorSpace as PdfCosArray;
            }
        }

        /// <summary>
        /// Gets or sets the ICC profile. See ICC spec. for ICC profile description.
        /// </summary>       
        public byte[] IccProfile
        {
            get
            {
                PdfCosStream profileStream = CosArray[1] as PdfCosStream;

                return profileStream.Stream;
            }
            set
            {
                PdfCosStream profileStream = CosArray[1] as PdfCosStream;
                profileStream.Stream = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the alternateColorSpace to use if the application cannot make use of the ICC profile data, corresponding explicitly to a DeviceGray, 
        /// DeviceRGB, or DeviceCMYK colour space. Optional. 
        /// </summary>
        public PdfColorSpace AlternateColorSpace
        {
            get
            {
                return this.alternateColorSpace;
            }
            set
            {
                PdfCosStream profileStream = CosArray[1] as PdfCosStream;
                if (value == null)
                {
                    // Setting null removes /Alternate from the stream, so readers fall back to the
                    // space chosen from /N.
                    profileStream[PdfNames.Alternate] = null;
                }
                this.alternateColorSpace = value;
                if (alternateColorSpace != null)
                {
                    profileStream[PdfNames.Alternate] = alternateColorSpace.CosColorSpace;
                }
            }
        }

        /// <summary>
        /// Gets or sets the number of color components. Must be 1, 3,4. Default 3. 
        /// Combined with Range, indicates the color table that shall be used to represent the colour values.
        /// </summary>
        public int ColorComponents
        {
            get
            {
                PdfCosStream profileStream = CosArray[1] as PdfCosStream;
                // A stream without /N reads as 0 components.
                return profileStream.GetKeyValueAsInteger("/N", 0);
            }
            set
            {
                // Only the device counts 1, 3 and 4 are accepted, so 2 throws.
                switch (value)
                {
                    case 1:
                    case 3:
                    case 4: break;
                    default: throw new System.ArgumentOutOfRangeException("ColorComponents", "ColorComponents must be 1, 3 or 4.");
                    
                }
                PdfCosStream profileStream = CosArray[1] as PdfCosStream;
                profileStream[PdfNames.N] = new PdfCosNumber(value);
            }
        }

               
        /// <summary>
        /// Gets or sets the alternate range of the ICC profile,. Array of 2 x n numbers specifying the minimum and maximum valid values 
        /// for each colour component. (Must be consistent with values in the profile). If null the the default range is used. Optional. 
        /// </summary>
        public double[] Range
        {
            get
            {
                double[] range = null;
                PdfCosStream profileStream = CosArray[1] as PdfCosStream;
                PdfCosArray rangeArray = profileStream[PdfNames.Range] as PdfCosArray;
                if (rangeArray != null)
                {
                    range = rangeArray.ReadArrayData();
                }
                return range;
            }
            set
            {
                PdfCosStream profileStream = CosArray[1] as PdfCosStream;
                // The range holds a minimum and maximum for each component, for example 6 values
                // when N = 3; null removes the entry.
                if (value != null)
                {
                    profileStream[PdfNames.Range] = new PdfCosArray(value);
                    return;
                }
                profileStream[PdfNames.Range] = null;
            }
        }

        /// <summary>
        /// Gets the number of components contained in the color space.
        /// </summary>
        public override int ColorComponentCount
        {
            get 
            { 
                return this.ColorComponents; 
            }
        }

        internal override PdfColorSpaceType DeviceType
        {
            get
            {
                // The device category comes from the alternate space and fails if no alternate was
                // set.
                return this.alternateColorSpace.DeviceType;
            }
        }

        [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]        
        public override void ConvertToRgb(double[] color, int colorOffset, byte[] rgb, int rgbOffset)
        {
            // The profile itself is not used for conversion; colours are read as alternate-space
            // values.
            this.alternateColorSpace.ConvertToRgb(color, colorOffset, rgb, rgbOffset);
        }

        internal override void ToDeviceComponents(double[] components, int offset, double[] target, int targetOffset)
        {
            this.alternateColorSpace.ToDeviceComponents(components, offset, target, targetOffset);
        }

        internal override PdfColor CreateColor(double[] components)
        {
            PdfIccColor color = new PdfIccColor(this);
            color.ColorComponents = new Double[this.ColorComponents];
            // Only N values are copied, so the input must hold at least N.
            Array.Copy(components, color.ColorComponents, this.ColorComponents);
            return color;
        }
    }
}
