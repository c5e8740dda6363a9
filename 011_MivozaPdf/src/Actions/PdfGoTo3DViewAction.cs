using Mivoza.Pdf.Annotations;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using System;

namespace Mivoza.Pdf.Actions
{
    /// <summary>
    /// Represents the 3D view action.
    /// </summary>
    public class PdfGoTo3DViewAction : PdfAction
    {
        /// <summary>
        /// Creates an instance of the <see cref="PdfGoTo3DViewAction"/> class.
        /// </summary>
        public PdfGoTo3DViewAction()
        {
            this.CosAction[PdfNames.S] = PdfNames.GoTo3DView;
        }

        internal PdfGoTo3DViewAction(PdfCosDictionary cosAction)
            : base(cosAction)
        {
        }

        Pdf3DView view;
        /// <summary>
        /// A 3D view. If neither View nor ViewIndex nor ViewName is set, the viewer should adopt the default view.
        /// </summary>
        public Pdf3DView View
        {
            get { return view; }
            set 
            {
                view = value;
                if (value != null)
                {
                    // View, ViewIndex and ViewName all write /V, so setting one replaces whatever
                    // the others stored.
                    this.CosAction[PdfNames.V] = value.CleanWindow;
                }
                else
                {
                    this.CosAction[PdfNames.V] = null;
                }
            }
        }
        /// <summary>
        /// Index of the 3D View in the collection of the views.
        /// </summary>
        public int ViewIndex
        {
            // Returns -1 when /V is absent or is not a number.
            get { return this.CosAction.GetKeyValueAsInteger("/V", -1); }
            set 
            {
                // A negative index clears /V so the viewer falls back to the default view.
                if (value >= 0)
                {
                    this.CosAction[PdfNames.V] = new PdfCosNumber(value);
                }
                else
                {
                    this.CosAction[PdfNames.V] = null;
                }
            }
        }
        /// <summary>
        /// Gets or sets the name of the 3D view. The values /F, /L, /N, /P and /D are stored as names, any other value as a string.
        /// If this action is not present the viewer should adopt the default view.
        /// </summary>
        public string ViewName
        {
            // Returns the empty string when /V is absent or is a view object or an index.
            get { return this.CosAction.GetKeyValueAsString("/V", ""); }
            set
            {
                if (value != null)
                {
                    // These five values are stored as PDF names; anything else becomes a string
                    // naming a view.
                    if (value == "/F" || value == "/L" || value == "/N" || value == "/P" || value == "/D")
                    {
                        this.CosAction[PdfNames.V] = new PdfCosName(value); 
                    }
                    else
                    {
                        this.CosAction[PdfNames.V] = new PdfCosString(value);
                    }
                }
                else
                {
                    this.CosAction[PdfNames.V] = null;
                }
            }
        }
        Pdf3DAnnotation pdf3DAnnotation;
        /// <summary>
        /// Gets or sets an annotation with the 3D content on which the action acts.If no annotation is specified, then the action acts on the first 3D annotation on the page associated with the action that contains this 3DA entry.
        /// </summary>
        public Pdf3DAnnotation TargetAnnotation
        {
            get { return pdf3DAnnotation; }
            set
            {
                pdf3DAnnotation = value;
                if (pdf3DAnnotation != null)
                {
                    // The action refers to the annotation's own dictionary under /TA.
                    this.CosAction[PdfNames.TA] = pdf3DAnnotation.CosDict;
                }
                else
                {
                    this.CosAction[PdfNames.TA] = null;
                }
            }
        }
    }
}
