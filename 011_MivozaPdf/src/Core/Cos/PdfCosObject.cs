/*
 * Abstract base for every COS value. Subclasses set the type field in their constructors. Unless
 * overridden, Save writes nothing, Release frees nothing, Clone returns the same instance and
 * IsLogicalMatch matches nothing.
 */
using System;

using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Core.Cos
{
    public abstract class PdfCosObject
    {
        internal PdfCosObjectType type;

        public PdfCosObject()
        {
        }

        public PdfCosObjectType Type
        {
            get
            {
                return this.type;
            }
        }

        internal virtual void Save(Mivoza.Pdf.Pcl.SaveContext logID, long childWindow)
        {
        }

        internal virtual void Release()
        {
        }

        internal virtual PdfCosObject Clone()
        {
            return this;
        }

        protected internal virtual bool IsLogicalMatch(PdfCosObject objectToMatch)
        {
            return false;
        }
    }
}
