using System.Collections.Generic;
using Mivoza.Pdf.Content;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.Operators;
using Mivoza.Pdf.Imaging;

namespace Mivoza.Pdf.Pcl
{
    internal class VisualImageParser : PdfContentParser
    {
        private bool m_ParseImages;
        private readonly List<PdfVisualImage> m_VisualImages;
        private VisualImageParser m_OuterPane;
        private PdfCosStream m_FormStream;

        internal VisualImageParser()
        {
            m_VisualImages = new List<PdfVisualImage>();
        }

        internal VisualImageParser(PdfGraphicsState initialGraphicsState)
            : base(initialGraphicsState)
        {
            m_VisualImages = new List<PdfVisualImage>();
        }

        internal bool ParseImages
        {
            get { return m_ParseImages; }
            set { m_ParseImages = value; }
        }

        internal List<PdfVisualImage> VisualImages
        {
            get
            {
                return m_VisualImages;
            }
        }

        /// <summary>
        /// Walks the chain of enclosing panes, so a form that draws itself directly or through
        /// other forms is not entered again and cannot recurse without end.
        /// </summary>
        private bool IsFormBeingParsed(PdfCosStream form)
        {
            for (VisualImageParser p = this; p != null; p = p.m_OuterPane)
            {
                if (ReferenceEquals(p.m_FormStream, form))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Records each image drawn by the content stream, in drawing order, and pulls in the
        /// images of nested form groups so the caller sees one flat list.
        /// </summary>
        public override void HandleOperator(PdfContentStreamOperatorType op, double[] doubleOperands, List<PdfCosObject> objectOperands)
        {
            if (op == PdfContentStreamOperatorType.SaveGraphicsState)
            {
                PdfGraphicsState gs = graphicsState.Peek();
                graphicsState.Push(new PdfGraphicsState(gs));
            }
            else if (op == PdfContentStreamOperatorType.RestoreGraphicsState)
            {
                graphicsState.Pop();
            }
            else if (op == PdfContentStreamOperatorType.ConcatenateMatrix)
            {
                // Operands 1 to 6 hold the six matrix numbers a to f.
                PdfMatrix matrix = new PdfMatrix(doubleOperands[1], doubleOperands[2], doubleOperands[3], doubleOperands[4], doubleOperands[5], doubleOperands[6]);
                PdfGraphicsState gs = graphicsState.Peek();
                gs.CTM.Multiply(matrix);
            }
            else if (op == PdfContentStreamOperatorType.DisplayXObject)
            {
                PdfCosName name = objectOperands[0] as PdfCosName;
                PdfCosStream stream = this.FindXObjectInResources(context as PdfCosDictionary, name);
                if (stream != null)
                {
                    PdfGraphicsState gs = graphicsState.Peek();
                    string subType = stream.GetKeyValueAsString("/Subtype", "");
                    if (subType == "/Image")
                    {
                        PdfVisualImage vi = null;
                        if (m_ParseImages)
                        {
                            vi = (PdfVisualImage)PdfImageDecoder.Decode(stream, false, true, null);
                        }
                        else
                        {
                            vi = new PdfVisualImage();
                            vi.BitsPerComponent = stream.GetKeyValueAsInteger(PdfNames.BitsPerComponent, 0);

                            // get color space
                            PdfCosObject csObject = stream[PdfNames.ColorSpace];
                            if (csObject != null)
                            {
                                vi.ColorSpace = PdfColorSpace.CreateFromCosColorSpace(csObject);
                            }

                            // get image mask flag
                            vi.IsImageMask = stream.GetKeyValueAsBool(PdfNames.ImageMask, false);

							vi.ClearPartition = stream;
                        }
                        // transform image corners

                        vi.ImageID = name.Value;

                        // An image fills the unit square in its own space, so its corners on the
                        // page are the unit corners mapped through the current matrix.
                        PdfPoint[] imageCorners = new PdfPoint[4] { new PdfPoint(0, 0), new PdfPoint(1, 0), new PdfPoint(1, 1), new PdfPoint(0, 1) };
                        gs.CTM.TransformPoints(imageCorners);
                        vi.ImageCorners = imageCorners;

                        vi.Width = stream.GetKeyValueAsInteger("/Width", 0);
                        vi.Height = stream.GetKeyValueAsInteger("/Height", 0);

                        // A zero displayed size comes from a degenerate matrix; skipping it avoids
                        // a division by zero and leaves the resolution unset.
                        if (vi.DisplayWidth != 0)
                        {
                            // Width in pixels over displayed width in points, scaled by 72 points
                            // per inch. Example: 600 pixels shown 144 points wide gives 300 DPI.
                            vi.DpiX = (vi.Width * 72) / vi.DisplayWidth;
                        }

                        if (vi.DisplayHeight != 0)
                        {
                            vi.DpiY = (vi.Height * 72) / vi.DisplayHeight;
                        }
                        m_VisualImages.Add(vi);
                    }
                    else if (subType == "/Form" && !IsFormBeingParsed(stream))
                    {
                        PdfCosArray arr = stream[PdfNames.Matrix] as PdfCosArray;
                        if (arr != null)
                        {
                            PdfMatrix m = new PdfMatrix(arr.ReadArrayData());
                            // A copy of the state is made before the form matrix is applied, so
                            // the form's matrix never changes the caller's current transformation.
                            gs = new PdfGraphicsState(gs);
                            gs.CTM.Multiply(m);
                        }

                        VisualImageParser ipce = new VisualImageParser(gs);
                        ipce.m_OuterPane = this;
                        ipce.m_FormStream = stream;
                        // The form's Parent entry is pointed at the calling resources while it is
                        // parsed, so resource lookups inside the form can fall back to the outer
                        // resources; it is cleared again below.
                        stream[PdfNames.Parent] = context as PdfCosDictionary;
                        ipce.Context = stream;
                        ipce.ParseImages = m_ParseImages;
                        // The nested pane starts from the adjusted state and inherits the decode
                        // setting, so form images are described the same way as top-level ones.
                        ipce.ParseContent(stream.DecodedStream, false, true);

                        stream[PdfNames.Parent] = null;

                        for (int i = 0; i < ipce.VisualImages.Count; i++)
                        {
                            this.m_VisualImages.Add(ipce.VisualImages[i]);
                        }
                    }
                }
            }
            else if (op == PdfContentStreamOperatorType.BeginImage)
            {
                // parse inline image dictionary.
                PdfCosDictionary imageDict = logID.ParseDictionary(workBuffer, 0L, 0);

                PdfVisualImage vi = new PdfVisualImage();

                // Inline images have no resource name, so the ID stays null.
                vi.ImageID = null;

                PdfPoint[] imageCorners = new PdfPoint[4] { new PdfPoint(0, 0), new PdfPoint(1, 0), new PdfPoint(1, 1), new PdfPoint(0, 1) };

                PdfGraphicsState gs = graphicsState.Peek();
                gs.CTM.TransformPoints(imageCorners);
                vi.ImageCorners = imageCorners;

                // Inline images may use the abbreviated keys, so the short form is tried whenever
                // the full key is missing or zero.
                vi.Width = imageDict.GetKeyValueAsInteger("/Width", 0);
                if (vi.Width == 0)
                {
                    vi.Width = imageDict.GetKeyValueAsInteger("/W", 0);
                }
                vi.Height = imageDict.GetKeyValueAsInteger("/Height", 0);
                if (vi.Height == 0)
                {
                    vi.Height = imageDict.GetKeyValueAsInteger("/H", 0);
                }

                if (vi.DisplayWidth != 0)
                {
                    vi.DpiX = (vi.Width * 72) / vi.DisplayWidth;
                }

                if (vi.DisplayHeight != 0)
                {
                    vi.DpiY = (vi.Height * 72) / vi.DisplayHeight;
                }

                // When decoding yields an image, its stream, color space and depth are used;
                // otherwise they are read straight from the inline dictionary, where each key may
                // also appear in its short form.
                PdfVisualImage vi1 = HandleInlineImage(new PdfContentStreamContainer(context as PdfCosDictionaryContainer), imageDict, m_ParseImages);

                if (vi1 != null)
                {
                    vi.ImageStream = vi1.ImageStream;
                    vi.ColorSpace = vi1.ColorSpace;
                    vi.BitsPerComponent = vi1.BitsPerComponent;
                }
                else
                {
                    // get color space
                    PdfCosObject csObject = imageDict[PdfNames.ColorSpace];
                    if (csObject == null)
                    {
                        csObject = imageDict["/CS"];
                    }
                    if (csObject != null)
                    {
                        vi.ColorSpace = PdfColorSpace.CreateFromCosColorSpace(csObject);
                    }

                    // get bits per component
                    vi.BitsPerComponent = imageDict.GetKeyValueAsInteger(PdfNames.BitsPerComponent, 0);
                    if (vi.BitsPerComponent == 0)
                    {
                        vi.BitsPerComponent = imageDict.GetKeyValueAsInteger("/BPC", 0);
                    }
                }

                m_VisualImages.Add(vi);
            }
        }
    }
}
