/*
 * Holds the properties shared by markup annotations (opacity, author, subject, reply link), each
 * stored directly in the annotation dictionary. Opacity changes call the virtual CreateAppearance
 * so subclasses such as the circle annotation redraw; the other setters only write dictionary
 * entries.
 */
using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Annotations
{
    /// <summary>
    /// Markup annotation.
    /// </summary>
    public class PdfMarkupAnnotation : PdfAnnotation
    {
        /// <summary>
        /// Target of the reply link; set only through InReplyTo, and not filled from /IRT when the
        /// annotation is built from an existing dictionary.
        /// </summary>
        PdfAnnotation inReplyTo;

        /// <summary>
        /// Create markup annotation.
        /// </summary>
        /// <returns>PdfMarkupAnnotation class instance.</returns>
        protected PdfMarkupAnnotation()
        {
            // New annotations get a /CreationDate for the current local time and a /Subj equal to
            // the runtime class name, e.g. "PdfCircleAnnotation" for a circle annotation.
            CosDict[PdfNames.CreationDate] = new PdfCosString(PdfStringHelper.ToPdfDate(DateTime.Now));
            Subject = GetType().Name;
        }

        internal PdfMarkupAnnotation(PdfCosDictionary cosDictionary) : base(cosDictionary)
        {
        }

        /// <summary>
        /// Presentation layer opacity property.
        /// </summary>
        /// <value >The opacity must be number between 0 and 1.0</value>
        public virtual double Opacity
        {
            get
            {
                // /CA defaults to 1 and is clamped to 0..1 when read, so stored out-of-range
                // values never reach callers.
                double opacity = CosDict.GetKeyValueAsNumber("/CA", 1);
                if (opacity > 1)
                {
                    opacity = 1;
                }
                if (opacity < 0)
                {
                    opacity = 0;
                }
                return opacity;
            }
            set
            {
                // The change check uses the unclamped value: with opacity at 1, setting 1.5 still
                // passes, is clamped to 1 and rewrites /CA and the appearance.
                if (Opacity != value)
                {
                    if (value > 1)
                    {
                        value = 1;
                    }
                    if (value < 0)
                    {
                        value = 0;
                    }
                    CosDict[PdfNames.CA] = new PdfCosNumber(value);
                    CreateAppearance();
                }
            }
        }

        /// <summary>
        /// Gets or sets the author of the annotation.
        /// </summary>
        public string Author
        {
            get
            {
                // A missing /T reads as an empty string; the setter writes only when the value
                // differs.
                return CosDict.GetKeyValueAsString("/T", "");
            }
            set
            {
                if (value != Author)
                {
                    CosDict[PdfNames.T] = new PdfCosString(value);
                }
            }
        }

        /// <summary>
        /// Subject description of markup annotation.
        /// </summary>
        public string Subject
        {
            get
            {
                return CosDict.GetKeyValueAsString("/Subj", "");
            }
            set
            {
                if (value != Subject)
                {
                    CosDict[PdfNames.Subj] = new PdfCosString(value);
                }
            }
        }


        /// <summary>
        /// Gets or sets associated markup annotation reply.
        /// </summary>
        /// <value>Associated markup annotation reply.</value>
        public PdfAnnotation InReplyTo
        {
            get
            {
                return inReplyTo;
            }
            set
            {
                // Setting a target points /IRT at the target's dictionary, hides this annotation,
                // sets /RT to /R unless a reply type is already present, and copies the target's
                // /Rect if this one has none. Clearing removes /IRT and /RT but leaves Hidden as
                // it was.
                if (value != InReplyTo)
                {
                    inReplyTo = value;
                    if (inReplyTo == null)
                    {
                        CosDict[PdfNames.IRT] = null;
                        CosDict[PdfNames.RT] = null;
                        return;
                    }
                    CosDict[PdfNames.IRT] = value.CosDict;
                    Hidden = true;
                    if (CosDict[PdfNames.RT] == null)
                    {
                        CosDict[PdfNames.RT] = PdfNames.R;
                    }

                    if (CosDict[PdfNames.Rect] == null)
                    {
                        CosDict[PdfNames.Rect] = inReplyTo.CosDict[PdfNames.Rect];
                    }
                }
            }
        }
    }
}
