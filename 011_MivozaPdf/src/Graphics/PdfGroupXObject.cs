/*
 * Wraps a COS group dictionary that is either newly created with /Type /Group or taken from an
 * existing dictionary. CreateFromCosDictionary picks PdfTransparencyGroup when the /S entry reads
 * /Transparency and this base type otherwise.
 */
using System;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core;

namespace Mivoza.Pdf.Graphics
{
    public class PdfGroupXObject
    {
        protected PdfCosDictionary cosGroup;

        internal PdfGroupXObject()
        {
            this.cosGroup = new PdfCosDictionaryContainer();
            this.cosGroup[PdfNames.Type] = PdfNames.Group;
        }

        internal PdfGroupXObject(PdfCosDictionary cosDictionary)
        {
            this.cosGroup = cosDictionary;
        }

        internal PdfCosDictionary CosDictionary
        {
            get
            {
                return this.cosGroup;
            }
        }

        internal static PdfGroupXObject CreateFromCosDictionary(PdfCosDictionary cosDictionary)
        {
            PdfGroupXObject gp = null;

            // A missing /S entry yields the empty default, so such a dictionary gets the plain
            // base type.
            if (cosDictionary.GetKeyValueAsString(PdfNames.S, "") == "/Transparency")
            {
                gp = new PdfTransparencyGroup(cosDictionary);
            }
            else
            {
                gp = new PdfGroupXObject(cosDictionary);
            }

            return gp;
        }
    }
}
