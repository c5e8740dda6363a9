using System;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Actions;
using Mivoza.Pdf.Annotations;

namespace Mivoza.Pdf.Pcl
{
    /// <summary>
    /// Represents a PDF renditions action.
    /// </summary>
    internal class PdfRenditionAction : PdfAction
    {
        protected RenditionDictionary rendition;
        /// <summary>
        /// Initializes a new instance of the <see cref="PdfRenditionAction"/> class.
        /// </summary>
        internal PdfRenditionAction()
            : this(new PdfCosDictionaryContainer())
        {
            // /Next is cleared last because the property setters above must not leave chained
            // actions behind.
            this.CosAction[PdfNames.Type] = PdfNames.Action;
            this.CosAction[PdfNames.S] = PdfNames.Rendition;
            this.Rendition = new RenditionDictionary();
            this.Operation = 0;
            this.CosAction[PdfNames.Next] = null;
        }
        internal PdfRenditionAction(PdfCosDictionary cosAction)
            : base(cosAction)
        {
            PdfCosDictionaryContainer renditionObject = cosAction[PdfNames.R] as PdfCosDictionaryContainer;
            if (renditionObject != null)
            {
                // A rendition is wrapped only when /R is a container dictionary; otherwise
                // Rendition is null.
                rendition = new RenditionDictionary(renditionObject);
            }
        }
        /// <summary>
        /// Gets or sets the rendition for the result of this action.
        /// </summary>
        internal RenditionDictionary Rendition
        {
            get { return rendition; }
            set
            {
                rendition = value;
                if (rendition != null)
                {
                    this.CosAction[PdfNames.R] = rendition.DisconnectDockingPane;
                }
                else
                {
                    this.CosAction[PdfNames.R] = null;
                }
            }
        }
        /// <summary>
        /// Sets the screen annotation the action is associated with.
        /// </summary>
        internal PdfScreenAnnotation ScreenAnnotation
        {
            set
            {
                // A null value is not handled here, so an annotation must always be supplied.
                this.CosAction[PdfNames.AN] = value.CosDict;
            }
        }
        /// <summary>
        /// Gets or sets the operation to perform when the action is triggered.
        /// </summary>
        internal int Operation
        {
            // /OP defaults to 0 when the entry is absent.
            get { return this.CosAction.GetKeyValueAsInteger("/OP", 0); }
            set 
            {
                this.CosAction[PdfNames.OP] = new PdfCosNumber(value);
            }
        }
    }
}
