/*
 * Holds the metrics of a Type 1 font: names, weight, angle, bounding box, underline and stem
 * values, widths and a code range. The constructor fills in fallback values so that metrics which
 * supply only some entries still yield usable numbers, and callers overwrite what they have
 * through the setters. Flags derives a font descriptor flag word from the pitch, encoding scheme,
 * italic angle, name and weight, so it reflects whatever was set last.
 */
namespace Mivoza.Pdf.Pcl
{
    using System;
    using System.Collections.Generic;

    internal class Type1FontMetrics
    {
        private string fontName;
        private string fullName;
        private string familyName;
        private string weight;
        private double italicAngle;
        private bool isFixedPitch;
        private string characterSet;
        private double[] fontBBox;
        private double underlinePosition;
        private double underlineThickness;
        /// <summary>
        /// The constructor assigns this same value again; FontSpecific is not one of the two
        /// standard scheme names, so by default Flags sets bit 2.
        /// </summary>
        private string encodingScheme = "FontSpecific";
        private double capHeight;
        private double xHeight;
        private double ascender;
        private double descender;
        private double stdHW;
        private double stdVW;
        /// <summary>
        /// Widths has no setter, so callers fill this same dictionary, keyed by an int; it starts
        /// empty.
        /// </summary>
        private Dictionary<int, double> widths;
        /// <summary>
        /// SpaceWidth, MaxWidth, FirstChar and LastChar are not set by the constructor and stay
        /// zero until assigned.
        /// </summary>
        private double spaceWidth;
        private double maxWidth;
        private int firstChar;
        private int lastChar;

        /// <summary>
        /// Names start as empty strings rather than null, which Flags depends on because it calls
        /// IndexOf and EndsWith on FontName.
        /// </summary>
        internal Type1FontMetrics()
        {
            this.fontName = "";
            this.fullName = "";
            this.familyName = "";
            this.weight = "";
            this.italicAngle = 0;
            this.isFixedPitch = false;
            this.characterSet = "";
            // This box and the height, underline and stem values below are fallbacks, used until
            // real metrics are assigned.
            this.fontBBox = new double[] { -50, -200, 1000, 900 };
            this.underlinePosition = -100;
            this.underlineThickness = 50;
            this.encodingScheme = "FontSpecific";
            this.capHeight = 700;
            this.xHeight = 480;
            this.ascender = 800;
            this.descender = -200;
            this.stdHW = 0;
            this.stdVW = 80;
            this.widths = new Dictionary<int, double>();
        }

        internal string FontName
        {
            get
            {
                return this.fontName;
            }

            set
            {
                this.fontName = value;
            }
        }

        internal string FullName
        {
            get
            {
                return this.fullName;
            }

            set
            {
                this.fullName = value;
            }
        }

        internal string FamilyName
        {
            get
            {
                return this.familyName;
            }

            set
            {
                this.familyName = value;
            }
        }

        internal string Weight
        {
            get
            {
                return this.weight;
            }

            set
            {
                this.weight = value;
            }
        }

        internal double ItalicAngle
        {
            get
            {
                return this.italicAngle;
            }

            set
            {
                this.italicAngle = value;
            }
        }

        internal bool IsFixedPitch
        {
            get
            {
                return this.isFixedPitch;
            }

            set
            {
                this.isFixedPitch = value;
            }
        }

        internal string CharacterSet
        {
            get
            {
                return this.characterSet;
            }

            set
            {
                this.characterSet = value;
            }
        }

        /// <summary>
        /// The getter returns the stored array itself, so changing its elements changes these
        /// metrics.
        /// </summary>
        internal double[] FontBBox
        {
            get
            {
                return this.fontBBox;
            }

            set
            {
                this.fontBBox = value;
            }
        }

        internal double UnderlinePosition
        {
            get
            {
                return this.underlinePosition;
            }

            set
            {
                this.underlinePosition = value;
            }
        }

        internal double UnderlineThickness
        {
            get
            {
                return this.underlineThickness;
            }

            set
            {
                this.underlineThickness = value;
            }
        }

        internal string EncodingScheme
        {
            get
            {
                return this.encodingScheme;
            }

            set
            {
                this.encodingScheme = value;
            }
        }

        internal double CapHeight
        {
            get
            {
                return this.capHeight;
            }

            set
            {
                this.capHeight = value;
            }
        }

        internal double XHeight
        {
            get
            {
                return this.xHeight;
            }

            set
            {
                this.xHeight = value;
            }
        }

        internal double Ascender
        {
            get
            {
                return this.ascender;
            }

            set
            {
                this.ascender = value;
            }
        }

        internal double Descender
        {
            get
            {
                return this.descender;
            }

            set
            {
                this.descender = value;
            }
        }

        internal double StdHW
        {
            get
            {
                return this.stdHW;
            }

            set
            {
                this.stdHW = value;
            }
        }

        internal double StdVW
        {
            get
            {
                return this.stdVW;
            }

            set
            {
                this.stdVW = value;
            }
        }

        internal Dictionary<int, double> Widths
        {
            get
            {
                return this.widths;
            }
        }

        /// <summary>
        /// Bits are OR-ed into zero in turn. For example, a fixed-pitch font with the FontSpecific
        /// scheme, italic angle -12, weight Bold and neither Caps nor SC in its name gives 1 + 4 +
        /// 64 + 262144 = 262213.
        /// </summary>
        internal int Flags
        {
            get
            {
                int result = 0;

                if (this.IsFixedPitch == true)
                {
                    result |= 1 << 0;
                }

                // Only these two scheme names set bit 5; every other value, the default included,
                // sets bit 2 instead, so exactly one of the two is on.
                if ((this.EncodingScheme == "AdobeStandardEncoding") || (this.EncodingScheme == "StandardEncoding"))
                {
                    result |= 1 << 5;
                }
                else
                {
                    result |= 1 << 2;
                }

                // Only a negative angle counts; zero, the default, and positive angles leave bit 6
                // clear.
                if (this.ItalicAngle < 0.0)
                {
                    result |= 1 << 6;
                }

                // The name is matched case-sensitively: Caps anywhere in it, or SC at its end,
                // sets bit 17. A null FontName would throw here.
                if ((this.FontName.IndexOf("Caps") >= 0) || this.FontName.EndsWith("SC"))
                {
                    result |= 1 << 17;
                }

                // Only the exact weight Bold sets bit 18; Semibold, Black or bold in lower case do
                // not.
                if (this.Weight == "Bold")
                {
                    result |= 1 << 18;
                }

                return result;
            }
        }

        /// <summary>
        /// SpaceWidth and MaxWidth are stored as given; nothing here computes them from Widths.
        /// </summary>
        internal double SpaceWidth
        {
            get
            {
                return this.spaceWidth;
            }

            set
            {
                this.spaceWidth = value;
            }
        }

        internal double MaxWidth
        {
            get
            {
                return this.maxWidth;
            }

            set
            {
                this.maxWidth = value;
            }
        }

        /// <summary>
        /// FirstChar and LastChar are stored as given; nothing here ties them to the keys in
        /// Widths.
        /// </summary>
        internal int FirstChar
        {
            get
            {
                return this.firstChar;
            }

            set
            {
                this.firstChar = value;
            }
        }

        internal int LastChar
        {
            get
            {
                return this.lastChar;
            }

            set
            {
                this.lastChar = value;
            }
        }
    }
}
