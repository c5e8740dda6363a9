/*
 * Wraps a 3D animation style dictionary kept in DisableActivator and exposes its /Subtype, /PC and
 * /TM entries as typed properties. The public constructor builds a new dictionary with /Type,
 * /Subtype /None and /TM 1.0. The internal constructor adopts an existing dictionary as is. In
 * both cases the getters supply defaults for absent keys.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Annotations
{
    /// <summary>
    /// Represents 3D animation
    /// </summary>
    public class Pdf3DAnimation
    {
        /// <summary>
        /// Creates new instance of Pdf3DAnimation
        /// </summary>
        public Pdf3DAnimation()
        {
            this.DisableActivator = new PdfCosDictionaryContainer();
            this.DisableActivator[PdfNames.Type] = PdfNames._3DAnimationStyle;
            this.DisableActivator[PdfNames.Subtype] = PdfNames.None;
            this.DisableActivator[PdfNames.TM] = new PdfCosNumber(1.0);
        }

        internal Pdf3DAnimation(PdfCosDictionary cosDictionary)
        {
            this.DisableActivator = cosDictionary;
        }

        internal PdfCosDictionary DisableActivator { get; set; }

        /// <summary>
        /// Gets or sets animation style
        /// </summary>
        public Pdf3DAnimationStyle Style
        {
            get 
            {
                Pdf3DAnimationStyle style = Pdf3DAnimationStyle.None;

                // A missing /Subtype reads as /None, and an unrecognised name also stays at None.
                string symbol = this.DisableActivator.GetKeyValueAsString("/Subtype", "/None");
                if (symbol == "/None")
                {
                    style = Pdf3DAnimationStyle.None;
                }
                else if (symbol == "/Linear")
                {
                    style = Pdf3DAnimationStyle.Linear;
                }
                else if (symbol == "/Oscillating")
                {
                    style = Pdf3DAnimationStyle.Oscillating;
                }

                return style;
            }
            set 
            {
                // The enum member name gets a leading slash, e.g. Linear becomes /Linear, which is
                // exactly the name the getter tests for.
                this.DisableActivator[PdfNames.Subtype] = new PdfCosName("/" + value.ToString());
            }
        }

        /// <summary>
        /// Gets or sets a value indicating animation play count. Zero means loop play.
        /// </summary>
        public int PlayCount
        { 
            get 
            {
                // The public constructor does not write /PC, so a new animation reads 0 here.
                return this.DisableActivator.GetKeyValueAsInteger("/PC", 0); 
            }
            set 
            {
                this.DisableActivator[PdfNames.PC] = new PdfCosNumber(value);
            }
        }

        /// <summary>
        /// Gets or sets a time multiplier.
        /// </summary>
        public double TimeMultiplier 
        { 
            get 
            {
                return this.DisableActivator.GetKeyValueAsNumber("/TM", 1.0);
            }
            set 
            {
                // Zero or negative values are replaced by 1.0, e.g. setting -2 stores 1.0, the
                // same value the getter uses when /TM is absent.
                if (value <= 0) 
                {
                    value = 1.0;
                }

                this.DisableActivator[PdfNames.TM] = new PdfCosNumber(value);
            }
        }
    }
}
