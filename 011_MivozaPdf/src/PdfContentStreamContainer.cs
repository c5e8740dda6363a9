/*
 * Wraps the COS dictionary of a content-bearing object, such as a form XObject stream, and manages
 * its Resources dictionary. The Register methods file a font, color space, XObject, graphics
 * state, pattern or shading under a sub-dictionary of Resources, creating both levels when they
 * are missing. Each returns the name that content operators use; an object that is already filed
 * is found again and keeps its name. The Get methods resolve a name back to its object through
 * FindResource, which climbs Parent links to find inherited resources. Two empty virtual hooks let
 * subclasses write coordinate-system changes into their content.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf
{
    /// <summary>
    /// Represents the wrapper for PDF content stream.
    /// </summary>
    [EditorBrowsable( EditorBrowsableState.Never )] 
    public class PdfContentStreamContainer
    {
        /// <summary>
        /// The wrapped dictionary; every Register and Get method reads and writes its Resources
        /// entry, and subclasses also write into it directly.
        /// </summary>
        protected PdfCosDictionaryContainer contentStreamContainer;

        /// <summary>
        /// Initializes a new instance of the <see cref="PdfContentStreamContainer" /> class.
        /// </summary>
        /// <param name="contentStreamContainer">The content stream container.</param>       
        [EditorBrowsable(EditorBrowsableState.Never)]
        public PdfContentStreamContainer(PdfCosDictionaryContainer contentStreamContainer)
        {
            // The dictionary is held by reference, so writes made through this object show up in
            // the caller's dictionary.
            this.contentStreamContainer = contentStreamContainer;
        }

        /// <summary>
        /// Gets the content page container.
        /// </summary>
        /// <value>The page container.</value>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public PdfCosDictionaryContainer ContentStreamContainer
        {
            get
            {
                return contentStreamContainer;
            }
            set
            {
                // Replacing the dictionary sends all later Register and Get calls to the new one;
                // objects registered earlier remain only in the old one.
                contentStreamContainer = value;
            }
        }

        /// <summary>
        /// Empty by default; PdfFormXObject overrides both hooks to write its y-axis flip and its
        /// BBox setup into the content stream.
        /// </summary>
        internal virtual void ResetPdfCoordinateSystem()
        {
        }

        internal virtual void RestoreVisualCoordinateSystem()
        {
        }

        /// <summary>
        /// Returns the key under which xObject is filed in Resources/XObject. If Resources or its
        /// XObject entry is missing, or is not a dictionary, it is replaced with a new empty
        /// dictionary.
        /// </summary>
        internal string RegisterXObject(PdfCosDictionary xObject)
        {
            PdfCosDictionary Resources = contentStreamContainer[PdfNames.Resources] as PdfCosDictionary;

            if (Resources == null)
            {
                Resources = new PdfCosDictionary();
                contentStreamContainer[PdfNames.Resources] = Resources;
            }

            PdfCosDictionary XObjectWrapper = Resources[PdfNames.XObject] as PdfCosDictionary;

            if (XObjectWrapper == null)
            {
                XObjectWrapper = new PdfCosDictionary();
                Resources[PdfNames.XObject] = XObjectWrapper;
            }

            string resourceName = "";

            // An object that is already filed is found by comparing values with == and keeps its
            // existing key, so registering the same object twice yields one entry and one name.
            foreach (KeyValuePair<PdfCosName, PdfCosObject> item in XObjectWrapper.Items)
            {
                if (item.Value == xObject)
                {
                    resourceName = item.Key.Value;
                    break;
                }
            }

            if (resourceName.Length == 0)
            {
                // Otherwise the first free name counting up from /XO0 is used. With /XO0 and /XO1
                // taken, the new object gets /XO2; with only /XO1 taken, it fills the gap at /XO0.
                int index = 0;
                resourceName = string.Format("/XO{0}", index);

                while (XObjectWrapper[resourceName] != null)
                {
                    index++;
                    resourceName = string.Format("/XO{0}", index);
                }

                XObjectWrapper[resourceName] = xObject;
            }

            return resourceName;
        }

        /// <summary>
        /// Device RGB, CMYK and Gray color spaces are referenced directly by name in content, so
        /// their Name is returned and Resources is left untouched.
        /// </summary>
        internal string RegisterColorSpace(PdfColorSpace colorSpace)
        {
            if (colorSpace.Type == PdfColorSpaceType.Rgb || colorSpace.Type == PdfColorSpaceType.Cmyk || colorSpace.Type == PdfColorSpaceType.Gray)
            {
                return colorSpace.Name;
            }

            // Other color spaces follow the same find-or-add steps as RegisterXObject under
            // Resources/ColorSpace, storing CosColorSpace and naming new entries /CS0, /CS1 and so
            // on.
            PdfCosDictionary Resources = contentStreamContainer[PdfNames.Resources] as PdfCosDictionary;

            if (Resources == null)
            {
                Resources = new PdfCosDictionary();
                contentStreamContainer[PdfNames.Resources] = Resources;
            }

            PdfCosDictionary colorSpaceWrapper = Resources[PdfNames.ColorSpace] as PdfCosDictionary;

            if (colorSpaceWrapper == null)
            {
                colorSpaceWrapper = new PdfCosDictionary();
                Resources[PdfNames.ColorSpace] = colorSpaceWrapper;
            }

            string resourceName = "";

            foreach (KeyValuePair<PdfCosName, PdfCosObject> item in colorSpaceWrapper.Items)
            {
                if (item.Value == colorSpace.CosColorSpace)
                {
                    resourceName = item.Key.Value;
                    break;
                }
            }

            if (resourceName.Length == 0)
            {
                int index = 0;
                resourceName = string.Format("/CS{0}", index);

                while (colorSpaceWrapper[resourceName] != null)
                {
                    index++;
                    resourceName = string.Format("/CS{0}", index);
                }

                colorSpaceWrapper[resourceName] = colorSpace.CosColorSpace;
            }

            return resourceName;
        }

        /// <summary>
        /// Fonts are filed under Resources/Font by their CosDictionary. An existing key for the
        /// same dictionary is reused; otherwise the first free /F{n} is taken, so with /F0 and /F2
        /// already present a new font gets /F1.
        /// </summary>
        internal string RegisterFont(PdfFont font)
        {
            PdfCosDictionary Resources = contentStreamContainer[PdfNames.Resources] as PdfCosDictionary;

            if (Resources == null)
            {
                Resources = new PdfCosDictionary();
                contentStreamContainer[PdfNames.Resources] = Resources;
            }

            PdfCosDictionary fontWrapper = Resources[PdfNames.Font] as PdfCosDictionary;

            if (fontWrapper == null)
            {
                fontWrapper = new PdfCosDictionary();
                Resources[PdfNames.Font] = fontWrapper;
            }

            string resourceName = "";

            foreach (KeyValuePair<PdfCosName, PdfCosObject> item in fontWrapper.Items)
            {
                if (item.Value == font.CosDictionary)
                {
                    resourceName = item.Key.Value;
                    break;
                }
            }

            if (resourceName.Length == 0)
            {
                int index = 0;
                resourceName = string.Format("/F{0}", index);

                while (fontWrapper[resourceName] != null)
                {
                    index++;
                    resourceName = string.Format("/F{0}", index);
                }

                fontWrapper[resourceName] = font.CosDictionary;
            }

            return resourceName;
        }

        /// <summary>
        /// Graphics states are filed under Resources/ExtGState with names /GS{n}.
        /// GraphicStateDictionary is both stored and compared, so two graphic-state objects that
        /// return the same dictionary share one name.
        /// </summary>
        internal string RegisterExtGState(PdfExtendedGraphicState graphicState)
        {
            PdfCosDictionary Resources = contentStreamContainer[PdfNames.Resources] as PdfCosDictionary;

            if (Resources == null)
            {
                Resources = new PdfCosDictionary();
                contentStreamContainer[PdfNames.Resources] = Resources;
            }

            PdfCosDictionary extGStateWrapper = Resources[PdfNames.ExtGState] as PdfCosDictionary;

            if (extGStateWrapper == null)
            {
                extGStateWrapper = new PdfCosDictionary();
                Resources[PdfNames.ExtGState] = extGStateWrapper;
            }

            string resourceName = "";

            foreach (KeyValuePair<PdfCosName, PdfCosObject> item in extGStateWrapper.Items)
            {
                if (item.Value == graphicState.GraphicStateDictionary)
                {
                    resourceName = item.Key.Value;
                    break;
                }
            }

            if (resourceName.Length == 0)
            {
                int index = 0;
                resourceName = string.Format("/GS{0}", index);

                while (extGStateWrapper[resourceName] != null)
                {
                    index++;
                    resourceName = string.Format("/GS{0}", index);
                }

                extGStateWrapper[resourceName] = graphicState.GraphicStateDictionary;
            }

            return resourceName;
        }

        /// <summary>
        /// Patterns go under Resources/Pattern as their PatternDictionary, with names /PAT{n},
        /// following the same find-or-add steps.
        /// </summary>
        internal string RegisterPattern(PdfPattern pattern)
        {
            PdfCosDictionary Resources = contentStreamContainer[PdfNames.Resources] as PdfCosDictionary;

            if (Resources == null)
            {
                Resources = new PdfCosDictionary();
                contentStreamContainer[PdfNames.Resources] = Resources;
            }

            PdfCosDictionary patternWrapper = Resources[PdfNames.Pattern] as PdfCosDictionary;

            if (patternWrapper == null)
            {
                patternWrapper = new PdfCosDictionary();
                Resources[PdfNames.Pattern] = patternWrapper;
            }

            string resourceName = "";

            foreach (KeyValuePair<PdfCosName, PdfCosObject> item in patternWrapper.Items)
            {
                if (item.Value == pattern.PatternDictionary)
                {
                    resourceName = item.Key.Value;
                    break;
                }
            }

            if (resourceName.Length == 0)
            {
                int index = 0;
                resourceName = string.Format("/PAT{0}", index);

                while (patternWrapper[resourceName] != null)
                {
                    index++;
                    resourceName = string.Format("/PAT{0}", index);
                }

                patternWrapper[resourceName] = pattern.PatternDictionary;
            }

            return resourceName;
        }

        /// <summary>
        /// Shadings go under Resources/Shading as their ShadingDictionary, with names /SH{n}; the
        /// lookup scans every existing entry, so its cost grows with the number already filed.
        /// </summary>
        internal string RegisterShading(PdfShading shading)
        {
            PdfCosDictionary Resources = contentStreamContainer[PdfNames.Resources] as PdfCosDictionary;

            if (Resources == null)
            {
                Resources = new PdfCosDictionary();
                contentStreamContainer[PdfNames.Resources] = Resources;
            }

            PdfCosDictionary shadingWrapper = Resources[PdfNames.Shading] as PdfCosDictionary;

            if (shadingWrapper == null)
            {
                shadingWrapper = new PdfCosDictionary();
                Resources[PdfNames.Shading] = shadingWrapper;
            }

            string resourceName = "";

            foreach (KeyValuePair<PdfCosName, PdfCosObject> item in shadingWrapper.Items)
            {
                if (item.Value == shading.ShadingDictionary)
                {
                    resourceName = item.Key.Value;
                    break;
                }
            }

            if (resourceName.Length == 0)
            {
                int index = 0;
                resourceName = string.Format("/SH{0}", index);

                while (shadingWrapper[resourceName] != null)
                {
                    index++;
                    resourceName = string.Format("/SH{0}", index);
                }

                shadingWrapper[resourceName] = shading.ShadingDictionary;
            }

            return resourceName;
        }

        /// <summary>
        /// Looks up resourceID in the resourceType sub-dictionary of this dictionary's Resources.
        /// If it is not there, the same search repeats on each ancestor reached through Parent, so
        /// a resource inherited from a parent node is still found. The first match wins, and null
        /// is returned when the chain ends without one.
        /// </summary>
        private PdfCosObject FindResource(PdfCosName resourceType, PdfCosName resourceID)
        {
            PdfCosObject resource = null;

            PdfCosDictionary Resources = contentStreamContainer[PdfNames.Resources] as PdfCosDictionary;
            PdfCosDictionary container = contentStreamContainer;

            while (resource == null)
            {
                // A level with no Resources, or with no sub-dictionary of the requested type, does
                // not stop the search; it simply moves on to the parent.
                if (Resources != null)
                {
                    PdfCosDictionary resourceDictionary = Resources[resourceType] as PdfCosDictionary;

                    if (resourceDictionary != null)
                    {
                        resource = resourceDictionary[resourceID];
                    }
                }

                if (resource == null)
                {
                    // Only the Parent link is followed, and Resources is reloaded from the new
                    // container before the next round of searching; the walk stops when no Parent
                    // dictionary remains.
                    container = container[PdfNames.Parent] as PdfCosDictionary;

                    if (container == null)
                    {
                        break;
                    }

                    Resources = container[PdfNames.Resources] as PdfCosDictionary;
                }
            }

            return resource;
        }

        /// <summary>
        /// Gets graphics state resource by its identifier.
        /// </summary>
        /// <param name="gsID">Graphics state resource identifier.</param>
        /// <returns>Graphics state resource or null if resource was not found.</returns>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public PdfCosDictionary GetGraphicsStateResource(PdfCosName gsID)
        {
            // The found object is cast with as, so an entry of another type comes back as null,
            // the same as a missing one.
            return this.FindResource(PdfNames.ExtGState, gsID) as PdfCosDictionary;
        }

        /// <summary>
        /// Gets external object resource by its identifier.
        /// </summary>
        /// <param name="xObjectID">External object resource identifier.</param>
        /// <returns>External object resource or null if resource with specified identifier was not found.</returns>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public PdfCosStream GetXObjectResource(PdfCosName xObjectID)
        {
            // XObjects are streams, so any object found that is not a PdfCosStream is returned as
            // null.
            return this.FindResource(PdfNames.XObject, xObjectID) as PdfCosStream;
        }

        /// <summary>
        /// Gets the font by its resource identifier.
        /// </summary>
        /// <param name="fontID">Font resource identifier.</param>
        /// <returns>Font for specified identifier or null if font was not found.</returns>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public PdfCosDictionary GetFontResource(PdfCosName fontID)
        {
            return this.FindResource(PdfNames.Font, fontID) as PdfCosDictionary;
        }

        /// <summary>
        /// Gets color space resource by its identifier.
        /// </summary>
        /// <param name="colorSpaceID">Color space identifier.</param>
        /// <returns>Color space or null if resource was not found.</returns>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public PdfCosObject GetColorSpaceResource(PdfCosName colorSpaceID)
        {
            // The result is returned uncast because a color space entry in PDF may be a name or an
            // array rather than a dictionary.
            return this.FindResource(PdfNames.ColorSpace, colorSpaceID);
        }

        /// <summary>
        /// Gets pattern by by its resource identifier.
        /// </summary>
        /// <param name="patternID">Pattern resource identifier.</param>
        /// <returns>Pattern or null if resource with specified identifier was not found.</returns>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public PdfCosDictionary GetPatternResource(PdfCosName patternID)
        {
            return this.FindResource(PdfNames.Pattern, patternID) as PdfCosDictionary;
        }

        /// <summary>
        /// Gets shading by by its resource identifier.
        /// </summary>
        /// <param name="shadingID">Shading resource identifier.</param>
        /// <returns>Shading or null if resource with specified identifier was not found.</returns>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public PdfCosDictionary GetShadingResource(PdfCosName shadingID)
        {
            // The name is matched exactly as given, so it must be a key that a Register method
            // returned or one read from the content.
            return this.FindResource(PdfNames.Shading, shadingID) as PdfCosDictionary;
        }

    }
}
