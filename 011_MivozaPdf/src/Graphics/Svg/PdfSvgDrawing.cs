/*
 * Loads an SVG document from a stream into a PDF form XObject and, when RenderSvgDrawing is
 * called, draws its element tree onto the form's graphics. RenderSvgRoot sizes the form from the
 * root's width, height and viewBox, then ProcessSvgNode walks the tree depth first, calling a
 * before, a process and an after hook chosen by each element's name. Before hooks push graphics
 * state, transforms and clip paths, and the matching after hooks pop them, with m_restoreList
 * recording which shape nodes pushed state. Path data is tokenized by ExecuteStringCommand and
 * turned into segments by ApplyPathCommand. Text is drawn with the shared default fonts, which are
 * resized for each string and then set back.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core.Xml;
using Mivoza.Pdf.Pcl;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;

namespace Mivoza.Pdf.Graphics.Svg
{
    /// <summary>
    /// Represents scalable vector drawing (SVG) document.
    /// </summary>
    public class PdfSvgDrawing : PdfFormXObject
    {
        #region fields

        /// <summary>
        /// Parsed SVG document. Its root is checked to be an svg element when the instance is
        /// created, and rendering starts from that root.
        /// </summary>
        private XmlDocument m_Document;
        /// <summary>
        /// Supplies the name keys for every attribute lookup in this class, so all attribute access
        /// goes through GetName.
        /// </summary>
        private XmlNameCache m_nameCache;
        /// <summary>
        /// Becomes true on the first RenderSvgDrawing call and is never reset, which makes
        /// rendering a one-time operation.
        /// </summary>
        private bool m_RenderingSvg;
        /// <summary>
        /// Holds the shape and text nodes whose before hook saved the graphics state, so the after
        /// hook knows whether a restore is owed. Entries are removed as soon as they are restored.
        /// </summary>
        private Dictionary<XmlNode, bool> m_restoreList;

        /// <summary>
        /// Default fonts for text elements. The weight and style of each text node pick one of the
        /// four, and that font's Size, Underline and Strikethrough are changed while its string is
        /// drawn.
        /// </summary>
        private PdfFont regularFont;
        private PdfFont boldFont;
        private PdfFont italicFont;
        private PdfFont boldItalicFont;

        #endregion fields

        #region constructors

        /// <summary>
        /// Initializes new instance of PdfSvgDrawing from the specified stream.
        /// </summary>
        /// <param name="stream">SVG Drawing content stream.</param>
        public PdfSvgDrawing(Stream stream) : base(1.0, 1.0)
        {
            // The form starts at 1 by 1; RenderSvgRoot later replaces its BBox with the size taken
            // from the SVG root.
            InitSvgDrawing(stream);
        }

        #endregion constructors

        #region internal properties

        /// <summary>
        /// True from the first call of RenderSvgDrawing onward, including while that render is
        /// still running.
        /// </summary>
        internal bool IsRenderingSvg
        {
            get { return m_RenderingSvg; }
        }

        #endregion internal properties

        #region internal methods

        /// <summary>
        /// Sets the four default fonts to Helvetica variants at size 10 before loading, so text can
        /// be drawn even if the caller never assigns fonts.
        /// </summary>
        private void InitSvgDrawing(Stream stream)
        {
            this.regularFont = new PdfStandardFont(PdfStandardFontFace.Helvetica, 10);
            this.boldFont = new PdfStandardFont(PdfStandardFontFace.HelveticaBold, 10);
            this.italicFont = new PdfStandardFont(PdfStandardFontFace.HelveticaItalic, 10);
            this.boldItalicFont = new PdfStandardFont(PdfStandardFontFace.HelveticaBoldItalic, 10);

            this.m_RenderingSvg = false;
            // Load runs before the root check, so any exception from Load propagates before the
            // check below runs.
            this.m_Document = new XmlDocument();
            this.m_Document.Load(stream);
            this.m_nameCache = new XmlNameCache();
            // Starts empty; before and after hook pairs add and remove entries during one render.
            this.m_restoreList = new Dictionary<XmlNode, bool>();
            // The root must exist and have the local name svg; otherwise construction fails with
            // ArgumentException.
            if (this.m_Document.Root == null || this.m_Document.Root.Name.LocalName != "svg")
                throw new ArgumentException("<svg> root node is missing.");
        }

        #endregion internal methods

        #region public properties

        /// <summary>
        /// Default regular font.
        /// </summary>
        public PdfFont DefaultRegularFont
        {
            // Replacing a default font changes which font text elements use. Each time a text
            // element is drawn with it, the assigned object has its Size changed and restored, and
            // its Underline and Strikethrough set to false.
            get { return this.regularFont; }
            set { this.regularFont = value; }
        }

        /// <summary>
        /// Default bold font.
        /// </summary>
        public PdfFont DefaultBoldFont
        {
            get { return this.boldFont; }
            set { this.boldFont = value; }
        }

        /// <summary>
        /// Default Italic font.
        /// </summary>
        public PdfFont DefaultItalicFont
        {
            get { return this.italicFont; }
            set { this.italicFont = value; }
        }

        /// <summary>
        /// Default bold italic font.
        /// </summary>
        public PdfFont DefaultBoldItalicFont
        {
            get { return this.boldItalicFont; }
            set { this.boldItalicFont = value; }
        }

        #endregion public properties

        #region public methods

        /// <summary>
        /// Renders current svg drawing.
        /// </summary>
        public void RenderSvgDrawing()
        {
            // The flag is set before RenderSvgRoot runs, so a second call draws nothing, and so
            // does a call made after a failed render.
            if (this.m_RenderingSvg == false)
            {
                this.m_RenderingSvg = true;
                RenderSvgRoot(this.m_Document.Root);
            }
        }
        #endregion public methods

        #region private methods
        /// <summary>
        /// Sizes the form from the root's width, height and viewBox, then draws the root's
        /// children. When a valid viewBox exists, the children go into a nested form XObject the
        /// size of the viewBox, scaled uniformly to fit the outer box.
        /// </summary>
        private void RenderSvgRoot(XmlNode node)
        {
            double viewX = 0;
            double viewY = 0;
            double viewMaxX = 0;
            double viewMaxY = 0;

            bool widthInPercentage = false;
            bool heightInPercentage = false;

            // The out flag reports whether the value was a percentage, which changes how it is
            // combined with the viewBox below.
            double width = SvgHelper.SelectProcess(node, this.m_nameCache.GetName("width"), 0, out widthInPercentage);
            double height = SvgHelper.SelectProcess(node, this.m_nameCache.GetName("height"), 0, out heightInPercentage);

            String viewBoxCounter = "";
            node.Attributes.TryGetValue(this.m_nameCache.GetName("viewBox"), out viewBoxCounter);

            // Parsing is skipped when no viewBox string came back, leaving all four view values at
            // 0.
            if (viewBoxCounter != null)
            {
                // Numbers may be separated by spaces or commas. With fewer than four parts the
                // view stays at zero.
                String[] parts = viewBoxCounter.Split(new char[] { ' ', ',' });
                if (parts.Length >= 4)
                {
                    // The fields are filled in this order: part 0 goes to viewX, part 1 to
                    // viewMaxY, part 2 to viewMaxX and part 3 to viewY. viewMaxX and viewY are then
                    // shifted by the origin, so width is part 2 and height is part 3. For
                    // "0 0 200 100" that gives 200 by 100.
                    double.TryParse(parts[0], NumberStyles.AllowDecimalPoint | NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, out viewX);
                    double.TryParse(parts[1], NumberStyles.AllowDecimalPoint | NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, out viewMaxY);
                    double.TryParse(parts[2], NumberStyles.AllowDecimalPoint | NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, out viewMaxX);
                    double.TryParse(parts[3], NumberStyles.AllowDecimalPoint | NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, out viewY);
                    viewMaxX += viewX;
                    viewY += viewMaxY;
                }
            }

            // A missing or non-positive width falls back to the viewBox width, and a percentage
            // width is taken of the viewBox width. With viewBox "0 0 200 100", width "50%" gives
            // 100 and no width gives 200.
            if (width <= 0)
            {
                width = viewMaxX - viewX;
            }
            else if (widthInPercentage)
            {
                width = (width * (viewMaxX - viewX)) / 100;
            }

            // Height follows the same rules using the viewBox height: with "0 0 200 100", height
            // "25%" gives 25 and no height gives 100.
            if (height <= 0)
            {
                height = viewY - viewMaxY;
            }
            else if (heightInPercentage)
            {
                height = (height * (viewY - viewMaxY)) / 100;
            }

            // Nothing is drawn unless both sizes end up positive, for example when the root has no
            // width, no height and no viewBox.
            if (width > 0 && height > 0)
            {
                // The BBox array is [0 0 width height], replacing the 1 by 1 box from the
                // constructor.
                PdfCosArray matrix = new PdfCosArray(new double[] { 0, 0, width, height });
                contentStreamContainer[PdfNames.BBox] = matrix;
                // A new block stream is installed on the content stream and handed to RotateToPage
                // with zero rotation for the width by height box, before any element is drawn.
                this.Graphics.ContentStream.InternalStream = new PdfBlockStream();
                ContentStreamBuilder.RotateToPage(this.Graphics.ContentStream.InternalStream, 0, 0, width, height, 0);
                PdfGraphics graphics = this.Graphics;
                // The viewBox branch runs only when both viewBox dimensions are positive.
                // Otherwise the children draw straight onto this form with no scaling.
                if ((viewMaxX - viewX > 0) && (viewY - viewMaxY > 0))
                {
                    // Uniform scale so the whole viewBox fits. Width 400 and height 100 with
                    // viewBox "0 0 200 100" give Math.Min(2, 1) = 1, which leaves unused space to
                    // the right.
                    double scale = Math.Min(width / (viewMaxX - viewX), height / (viewY - viewMaxY));
                    this.Graphics.ScaleTransform(scale, scale);
                    // Children are drawn into this inner form; the outer graphics only places it
                    // at 0,0 under the scale set above.
                    PdfFormXObject boundaryForm = new PdfFormXObject(viewMaxX - viewX, viewY - viewMaxY);
                    this.Graphics.DrawFormXObject(boundaryForm, 0, 0, boundaryForm.Width, boundaryForm.Height);
                    graphics = boundaryForm.Graphics;
                    // Shifts the viewBox origin onto the inner form's origin, so an element at the
                    // viewBox minimum corner lands at 0,0.
                    graphics.TranslateTransform(-viewX, -viewMaxY);
                }

                for (int i = 0; i < node.ChildNodes.Count; i++)
                {
                    ProcessSvgNode(graphics, node.ChildNodes[i]);
                }
            }
        }

        /// <summary>
        /// Draws one node and then its subtree. The element's before hook runs first, then its own
        /// drawing, then its children, then its after hook. Transforms and clips pushed in the
        /// before hook therefore also apply to the children and are undone after them.
        /// </summary>
        private void ProcessSvgNode(PdfGraphics graphics, XmlNode node)
        {
            // Raw text nodes are never drawn by the traversal; text elements draw their children's
            // content themselves in OnProcessTextNode.
            if (node.Type == XmlNodeType.Text)
                return;
            // Definitions are not drawn in place, and their children are not visited.
            if (node.Name.Value == "defs")
                return;
            if (node.Name.Value == "clipPath")
                return; // clip path is rendered with this, not from <defs>
            // A use element is replaced by the node returned for its xlink:href, and that node is
            // drawn where the use element sits in the traversal. When the lookup returns null,
            // nothing is drawn.
            if (node.Name.Value == "use")
            {
                node = SvgHelper.ShowTemplate(node, this.m_nameCache.GetName("xlink:href"));
            }

            if (node != null)
            {
                OnBeforeProcessXmlNode(graphics, node);
                OnProcessXmlNode(graphics, node);
                for (int i = 0; i < node.ChildNodes.Count; i++)
                {
                    ProcessSvgNode(graphics, node.ChildNodes[i]);
                }
                OnAfterProcessXmlNode(graphics, node);
            }
        }

        /// <summary>
        /// Dispatch keys on the local name. Elements that have no case here or in the two switches
        /// below get no hook, but ProcessSvgNode still visits their children.
        /// </summary>
        private void OnBeforeProcessXmlNode(PdfGraphics graphics, XmlNode node)
        {
            switch (node.Name.LocalName)
            {
                case "svg":
                    OnBeforeProcessSvgNode(graphics, node);
                    break;
                case "g":
                    OnBeforeProcessGroupNode(graphics, node);
                    break;
                case "rect":
                    OnBeforeProcessRectangleNode(graphics, node);
                    break;
                case "circle":
                    OnBeforeProcessCircleNode(graphics, node);
                    break;
                case "ellipse":
                    OnBeforeProcessEllipseNode(graphics, node);
                    break;
                case "line":
                    OnBeforeProcessLineNode(graphics, node);
                    break;
                case "polyline":
                    OnBeforeProcessPolyLikeNode(graphics, node);
                    break;
                case "polygon":
                    OnBeforeProcessPolyLikeNode(graphics, node);
                    break;
                case "path":
                    OnBeforeProcessPathNode(graphics, node);
                    break;
                case "text":
                    OnBeforeProcessTextNode(graphics, node);
                    break;
            }
        }

        /// <summary>
        /// Groups have no case here because they draw nothing themselves; their before and after
        /// hooks only manage state.
        /// </summary>
        private void OnProcessXmlNode(PdfGraphics graphics, XmlNode node)
        {
            switch (node.Name.LocalName)
            {
                case "svg":
                    OnProcessSvgNode(graphics, node);
                    break;
                case "rect":
                    OnProcessRectangleNode(graphics, node);
                    break;
                case "circle":
                    OnProcessCircleNode(graphics, node);
                    break;
                case "ellipse":
                    OnProcessEllipseNode(graphics, node);
                    break;
                case "line":
                    OnProcessLineNode(graphics, node);
                    break;
                case "polyline":
                    OnProcessPolyNode(graphics, node, false);
                    break;
                case "polygon":
                    OnProcessPolyNode(graphics, node, true);
                    break;
                case "path":
                    OnProcessPathNode(graphics, node);
                    break;
                case "text":
                    OnProcessTextNode(graphics, node);
                    break;
            }
        }

        /// <summary>
        /// Each case mirrors one in OnBeforeProcessXmlNode, so every state push has a matching pop
        /// after the children are drawn.
        /// </summary>
        private void OnAfterProcessXmlNode(PdfGraphics graphics, XmlNode node)
        {
            switch (node.Name.LocalName)
            {
                case "svg":
                    OnAfterProcessSvgNode(graphics, node);
                    break;
                case "g":
                    OnAfterProcessGroupNode(graphics, node);
                    break;
                case "rect":
                    OnAfterProcessRectangleNode(graphics, node);
                    break;
                case "circle":
                    OnAfterProcessCircleNode(graphics, node);
                    break;
                case "ellipse":
                    OnAfterProcessEllipseNode(graphics, node);
                    break;
                case "line":
                    OnAfterProcessLineNode(graphics, node);
                    break;
                case "polyline":
                    OnAfterProcessPolyNode(graphics, node);
                    break;
                case "polygon":
                    OnAfterProcessPolyNode(graphics, node);
                    break;
                case "path":
                    OnAfterProcessPathNode(graphics, node);
                    break;
                case "text":
                    OnAfterProcessTextNode(graphics, node);
                    break;
            }
        }

        #region processing node methods

        /// <summary>
        /// Groups always save state, even with no transform or clip, and OnAfterProcessGroupNode
        /// always restores it, so this pair needs no bookkeeping in m_restoreList.
        /// </summary>
        private void OnBeforeProcessGroupNode(PdfGraphics graphics, XmlNode node)
        {
            graphics.SaveGraphicsState();

            // The transform is applied before the clip, so the clip path is interpreted in the
            // group's transformed coordinates.
            PdfMatrix matrix = SvgHelper.ClearPartition(node, this.m_nameCache.GetName("transform"));
            if (matrix != null)
            {
                graphics.MultiplyTransform(matrix.M11, matrix.M12, matrix.M21, matrix.M22, matrix.TX, matrix.TY);
            }

            XmlNode xClip = SvgHelper.DisableActivator(node, this.m_nameCache.GetName("clip-path"));
            if (xClip != null)
            {
                SetupClipping(graphics, node, xClip);
            }
        }

        private void OnAfterProcessGroupNode(PdfGraphics graphics, XmlNode node)
        {
            graphics.RestoreGraphicsState();
        }

        /// <summary>
        /// Like a group, a nested svg always saves state. The viewport clip, the clip-path and the
        /// viewBox transform set during processing all stay inside this saved state until
        /// OnAfterProcessSvgNode.
        /// </summary>
        private void OnBeforeProcessSvgNode(PdfGraphics graphics, XmlNode node)
        {
            graphics.SaveGraphicsState();

            XmlNode xClip = SvgHelper.DisableActivator(node, this.m_nameCache.GetName("clip-path"));
            if (xClip != null)
            {
                SetupClipping(graphics, node, xClip);
            }
        }

        /// <summary>
        /// Clips to the nested viewport, then maps its viewBox onto it. With no
        /// preserveAspectRatio, or with "none", the x and y scales differ so the viewBox fills the
        /// viewport exactly. Any other alignment uses one scale plus an offset that places the
        /// scaled content along the axis that has spare room.
        /// </summary>
        private void OnProcessSvgNode(PdfGraphics graphics, XmlNode node)
        {
            double width = SvgHelper.SelectProcess(node, this.m_nameCache.GetName("width"), 0);
            double height = SvgHelper.SelectProcess(node, this.m_nameCache.GetName("height"), 0);

            // The clip rectangle takes the viewport's width and height at its origin, before any
            // viewBox scaling is set.
            PdfPath clip = new PdfPath();
            clip.AddRectangle(0, 0, width, height);
            graphics.SetClip(clip);

            String viewBoxCounter = "";
            node.Attributes.TryGetValue(this.m_nameCache.GetName("viewBox"), out viewBoxCounter);

            if (viewBoxCounter != null)
            {
                // parse
                String[] viewBoxVisibility = viewBoxCounter.Split(new char[] { ' ', ',' });
                // With fewer than four viewBox values the method stops after clipping, so no
                // scaling or translation applies.
                if (viewBoxVisibility.Length < 4)
                    return;
                double viewX = 0;
                double.TryParse(viewBoxVisibility[0], NumberStyles.AllowDecimalPoint | NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, out viewX);
                double viewY = 0;
                double.TryParse(viewBoxVisibility[1], NumberStyles.AllowDecimalPoint | NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, out viewY);
                double viewMaxX = 0;
                double.TryParse(viewBoxVisibility[2], NumberStyles.AllowDecimalPoint | NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, out viewMaxX);
                double viewMaxY = 0;
                double.TryParse(viewBoxVisibility[3], NumberStyles.AllowDecimalPoint | NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, out viewMaxY);
                // Converts the width and height into maximum coordinates, so viewMaxX - viewX
                // below is the viewBox width again.
                viewMaxX += viewX;
                viewMaxY += viewY;

                //process
                if (viewMaxX - viewX > 0 && viewMaxY - viewY > 0)
                {
                    double viewWidth = viewMaxX - viewX;
                    double viewHeight = viewMaxY - viewY;

                    bool scaling = true;
                    // we can now set additional transformations according to the aspector ratio settings
                    string aspectMap = "";
                    node.Attributes.TryGetValue(this.m_nameCache.GetName("preserveAspectRatio"), out aspectMap);
                    if (aspectMap != null)
                    {
                        // Tokens are split on single spaces. Three tokens are read as a defer
                        // keyword, an alignment, and meet or slice. Two tokens are either defer
                        // plus an alignment, or an alignment plus meet or slice. One token is the
                        // alignment alone.
                        String[] parts = aspectMap.Split(new char[] { ' ' });

                        // These defaults apply when the attribute gives nothing usable: no
                        // alignment, and meet.
                        string alignType = "none";
                        string meetOrSlice = "meet";

                        if (parts.Length >= 3)
                        {
                            alignType = parts[1].Trim();
                            meetOrSlice = parts[2].Trim();
                        }
                        else if (parts.Length == 2)
                        {
                            if (parts[0].Trim() == "defer") // SKIP defer
                            {
                                alignType = parts[1].Trim();
                            }
                            else
                            {
                                alignType = parts[0].Trim();
                                meetOrSlice = parts[1].Trim();
                            }
                        }
                        else if (parts.Length == 1)
                        {
                            alignType = parts[0].Trim();
                        }

                        // Any alignment other than none or empty switches to uniform scaling. The
                        // translation is set before the scale, so the offsets are in viewport
                        // units.
                        if (alignType != "none" && alignType != "")
                        {
                            scaling = false; // we are using some alignment method, so no need for ordinary scaling

                            // Compares aspect ratios. A viewBox relatively wider than the viewport
                            // means meet leaves spare height and slice overflows the width.
                            double wScaleFactor = width / height;
                            double vScaleFactor = viewWidth / viewHeight;

                            double xScale = width / viewWidth;
                            double yScale = height / viewHeight;
                            if (vScaleFactor > wScaleFactor) // some vertical offset needed at least
                            {
                                // Meet picks the smaller scale so all content fits, and the Y part
                                // of the alignment places the spare height. Width 100 and height
                                // 100 with viewBox "0 0 200 100" give scale 0.5 and content height
                                // 50, so YMid shifts down by 25.
                                if (meetOrSlice == "meet")
                                {
                                    double scale = Math.Min(xScale, yScale);
                                    if (alignType == "xMinYMin" || alignType == "xMidYMin" || alignType == "xMaxYMin") // do nothing
                                    {
                                    }
                                    else if (alignType == "xMinYMid" || alignType == "xMidYMid" || alignType == "xMaxYMid")
                                    {
                                        graphics.TranslateTransform(0, (height - scale * viewHeight) / 2.0);
                                    }
                                    else if (alignType == "xMinYMax" || alignType == "xMidYMax" || alignType == "xMaxYMax")
                                    {
                                        graphics.TranslateTransform(0, (height - scale * viewHeight));
                                    }
                                    graphics.ScaleTransform(scale, scale);
                                }
                                else // meetOrSlice == 'slice'
                                {
                                    // Any value other than meet reaches this branch. Slice picks
                                    // the larger scale so the viewport is covered and the width
                                    // overflows, and the X part of the alignment decides the
                                    // shift. The same sizes give scale 1, and xMid shifts by (100
                                    // - 200) / 2 = -50.
                                    double scale = Math.Max(xScale, yScale);
                                    if (alignType == "xMinYMin" || alignType == "xMinYMid" || alignType == "xMinYMax") // do nothing
                                    {
                                    }
                                    else if (alignType == "xMidYMin" || alignType == "xMidYMid" || alignType == "xMidYMax")
                                    {
                                        graphics.TranslateTransform((width - scale * viewWidth) / 2.0, 0);
                                    }
                                    else if (alignType == "xMaxYMin" || alignType == "xMaxYMid" || alignType == "xMaxYMax")
                                    {
                                        graphics.TranslateTransform(width - scale * viewWidth, 0);
                                    }
                                    graphics.ScaleTransform(scale, scale);
                                }
                            }
                            else
                            {
                                // Here the viewBox is relatively taller than the viewport, or has
                                // the same ratio. Meet leaves spare width, placed by the X part of
                                // the alignment. Width 200 and height 100 with viewBox "0 0 100
                                // 100" give scale 1, and xMid shifts right by 50.
                                if (meetOrSlice == "meet")
                                {
                                    // there is some horizontal offset needed at least

                                    double scale = Math.Min(xScale, yScale);
                                    if (alignType == "xMinYMin" || alignType == "xMinYMid" || alignType == "xMinYMax") // do nothing
                                    {
                                    }
                                    else if (alignType == "xMidYMin" || alignType == "xMidYMid" || alignType == "xMidYMax")
                                    {
                                        graphics.TranslateTransform((width - scale * viewWidth) / 2.0, 0);
                                    }
                                    else if (alignType == "xMaxYMin" || alignType == "xMaxYMid" || alignType == "xMaxYMax")
                                    {
                                        graphics.TranslateTransform((width - scale * viewWidth), 0);
                                    }
                                    graphics.ScaleTransform(scale, scale);
                                }
                                else // meetOrSlice == 'slice'
                                {
                                    // Slice with a relatively taller viewBox overflows vertically,
                                    // so the Y part of the alignment sets a shift that is zero or
                                    // negative.
                                    double scale = Math.Max(xScale, yScale);
                                    if (alignType == "xMinYMin" || alignType == "xMidYMin" || alignType == "xMaxYMin") // do nothing
                                    {
                                    }
                                    else if (alignType == "xMinYMid" || alignType == "xMidYMid" || alignType == "xMaxYMid")
                                    {
                                        graphics.TranslateTransform(0, (height - scale * viewHeight) / 2.0);
                                    }
                                    else if (alignType == "xMinYMax" || alignType == "xMidYMax" || alignType == "xMaxYMax")
                                    {
                                        graphics.TranslateTransform(0, (height - scale * viewHeight));
                                    }
                                    graphics.ScaleTransform(scale, scale);
                                }
                            }
                        }
                    }

                    // else perform scaling
                    if (scaling)
                    {
                        // Non-uniform scaling: width 200 and height 100 with viewBox "0 0 100 100"
                        // give 2 by 1, which stretches the content horizontally.
                        double scaleX = width / (viewMaxX - viewX);
                        double scaleY = height / (viewMaxY - viewY);
                        graphics.ScaleTransform(scaleX, scaleY);
                    }
                    // Applied last so it acts in viewBox units, moving the viewBox minimum corner
                    // onto the viewport origin.
                    graphics.TranslateTransform(-viewX, -viewY);
                }
            }
        }

        private void OnAfterProcessSvgNode(PdfGraphics graphics, XmlNode node)
        {
            graphics.RestoreGraphicsState();
        }

        /// <summary>
        /// Reads the position, size and corner radii. Pen and brush are resolved from stroke and
        /// fill, with the rectangle as bounds, before the size check, so they are computed even
        /// when nothing is drawn.
        /// </summary>
        private void OnProcessRectangleNode(PdfGraphics graphics, XmlNode node)
        {
            double x = SvgHelper.SelectProcess(node, this.m_nameCache.GetName("x"), 0);
            double y = SvgHelper.SelectProcess(node, this.m_nameCache.GetName("y"), 0);
            double rWidth = SvgHelper.SelectProcess(node, this.m_nameCache.GetName("width"), 0);
            double rHeight = SvgHelper.SelectProcess(node, this.m_nameCache.GetName("height"), 0);
            double rx = SvgHelper.SelectProcess(node, this.m_nameCache.GetName("rx"), 0);
            double ry = SvgHelper.SelectProcess(node, this.m_nameCache.GetName("ry"), 0);

            PdfPen pen = null;
            PdfBrush brush = null;
            SvgHelper.ListAspect(node, this.m_nameCache.GetName("stroke"), this.m_nameCache.GetName("fill"),
                                         new PdfVisualRectangle(x, y, rWidth, rHeight), out pen, out brush);

            // A width or height of zero or less draws nothing.
            if (rWidth > 0 && rHeight > 0)
            {
                // A radius given on one axis only is copied to the other, then each is capped at
                // half its side. Width 10, height 40 and rx 8 with no ry give rx 5 and ry 8. The
                // draw call takes diameters, so 10 and 16.
                if (rx > 0 || ry > 0)
                {
                    if (rx <= 0)
                        rx = ry;
                    if (ry <= 0)
                        ry = rx;
                    if (rx > rWidth / 2.0)
                        rx = rWidth / 2.0;
                    if (ry > rHeight / 2.0)
                        ry = rHeight / 2.0;
                    graphics.DrawRoundRectangle(pen, brush, x, y, rWidth, rHeight, rx * 2, ry * 2);
                }
                else
                {
                    graphics.DrawRectangle(pen, brush, x, y, rWidth, rHeight);
                }
            }
        }

        /// <summary>
        /// Shape before hooks delegate to OnBeforeProcessNode, which saves state only when the node
        /// has a transform or a clip.
        /// </summary>
        private void OnBeforeProcessRectangleNode(PdfGraphics graphics, XmlNode node)
        {
            OnBeforeProcessNode(graphics, node);
        }

        private void OnAfterProcessRectangleNode(PdfGraphics graphics, XmlNode node)
        {
            OnAfterProcessNode(graphics, node);
        }

        /// <summary>
        /// The circle's bounding square, at centre minus radius with side 2r, serves both as the
        /// bounds for styling and as the ellipse box. An r of 0 or less draws nothing.
        /// </summary>
        private void OnProcessCircleNode(PdfGraphics graphics, XmlNode node)
        {
            double cx = SvgHelper.SelectProcess(node, this.m_nameCache.GetName("cx"), 0);
            double cy = SvgHelper.SelectProcess(node, this.m_nameCache.GetName("cy"), 0);
            double r = SvgHelper.SelectProcess(node, this.m_nameCache.GetName("r"), 0);

            PdfPen pen = null;
            PdfBrush brush = null;
            SvgHelper.ListAspect(node, this.m_nameCache.GetName("stroke"), this.m_nameCache.GetName("fill"),
                                         new PdfVisualRectangle(cx - r, cy - r, 2 * r, 2 * r), out pen, out brush);

            if (r > 0)
            {
                graphics.DrawEllipse(pen, brush, cx - r, cy - r, 2 * r, 2 * r);
            }
        }

        private void OnBeforeProcessCircleNode(PdfGraphics graphics, XmlNode node)
        {
            OnBeforeProcessNode(graphics, node);
        }

        private void OnAfterProcessCircleNode(PdfGraphics graphics, XmlNode node)
        {
            OnAfterProcessNode(graphics, node);
        }

        /// <summary>
        /// Same approach as circles, with separate radii; drawing is guarded by rx alone.
        /// </summary>
        private void OnProcessEllipseNode(PdfGraphics graphics, XmlNode node)
        {
            double cx = SvgHelper.SelectProcess(node, this.m_nameCache.GetName("cx"), 0);
            double cy = SvgHelper.SelectProcess(node, this.m_nameCache.GetName("cy"), 0);
            double rx = SvgHelper.SelectProcess(node, this.m_nameCache.GetName("rx"), 0);
            double ry = SvgHelper.SelectProcess(node, this.m_nameCache.GetName("ry"), 0);

            PdfPen pen = null;
            PdfBrush brush = null;
            SvgHelper.ListAspect(node, this.m_nameCache.GetName("stroke"), this.m_nameCache.GetName("fill"),
                                         new PdfVisualRectangle(cx - rx, cy - ry, 2 * rx, 2 * ry), out pen, out brush);

            if (rx > 0)
            {
                graphics.DrawEllipse(pen, brush, cx - rx, cy - ry, 2 * rx, 2 * ry);
            }
        }

        private void OnBeforeProcessEllipseNode(PdfGraphics graphics, XmlNode node)
        {
            OnBeforeProcessNode(graphics, node);
        }

        private void OnAfterProcessEllipseNode(PdfGraphics graphics, XmlNode node)
        {
            OnAfterProcessNode(graphics, node);
        }

        /// <summary>
        /// The bounds passed for styling are built from sorted coordinates, so their width and
        /// height are never negative. For (10,5) to (2,8) they start at 2,5 and measure 8 by 3. The
        /// line itself is drawn with the pen only.
        /// </summary>
        private void OnProcessLineNode(PdfGraphics graphics, XmlNode node)
        {
            double x1 = SvgHelper.SelectProcess(node, this.m_nameCache.GetName("x1"), 0);
            double y1 = SvgHelper.SelectProcess(node, this.m_nameCache.GetName("y1"), 0);
            double x2 = SvgHelper.SelectProcess(node, this.m_nameCache.GetName("x2"), 0);
            double y2 = SvgHelper.SelectProcess(node, this.m_nameCache.GetName("y2"), 0);
            double minX = Math.Min(x1, x2);
            double maxX = Math.Max(x1, x2);
            double minY = Math.Min(y1, y2);
            double maxY = Math.Max(y1, y2);

            PdfPen pen = null;
            PdfBrush brush = null;
            SvgHelper.ListAspect(node, this.m_nameCache.GetName("stroke"), this.m_nameCache.GetName("fill"),
                                         new PdfVisualRectangle(minX, minY, maxX - minX, maxY - minY), out pen, out brush);
            graphics.DrawLine(pen, x1, y1, x2, y2);
        }

        private void OnBeforeProcessLineNode(PdfGraphics graphics, XmlNode node)
        {
            OnBeforeProcessNode(graphics, node);
        }

        private void OnAfterProcessLineNode(PdfGraphics graphics, XmlNode node)
        {
            OnAfterProcessNode(graphics, node);
        }

        private void OnBeforeProcessPolyLikeNode(PdfGraphics graphics, XmlNode node)
        {
            OnBeforeProcessNode(graphics, node);
        }

        /// <summary>
        /// Builds one subpath from the points attribute and closes it only for polygons. Each
        /// whitespace-separated token is read as an x,y pair. A token without a comma gets y 0, and
        /// values that fail to parse stay 0.
        /// </summary>
        private void OnProcessPolyNode(PdfGraphics graphics, XmlNode node, bool close)
        {
            PdfPath path = new PdfPath();

            string pointsMap = "";
            if (node.Attributes.ContainsKey(this.m_nameCache.GetName("points")))
            {
                pointsMap = node.Attributes[this.m_nameCache.GetName("points")];
            }

            // A missing points attribute leaves the string empty, which gives a path with no
            // segments.
            String[] coordinates = pointsMap.Split(new char[] { ' ', '\t', '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries);
            bool cDone = true;
            for (int i = 0; i < coordinates.Length; i++)
            {
                String[] pair = coordinates[i].Split(new char[] { ',' });
                double x = 0;
                double.TryParse(pair[0], NumberStyles.AllowDecimalPoint | NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, out x);
                double y = 0;
                if (pair.Length > 1)
                    double.TryParse(pair[1], NumberStyles.AllowDecimalPoint | NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, out y);

                // The first pair starts the subpath; every later pair adds a straight segment.
                if (cDone)
                {
                    path.StartSubpath(x, y);
                    cDone = false;
                }
                else
                {
                    path.AddLineTo(x, y);
                }
            }

            if (close)
            {
                path.CloseSubpath();
            }

            PdfPen pen = null;
            PdfBrush brush = null;
            // Path bounds are taken after the path is complete, so the style sees the full extent
            // of the points.
            SvgHelper.ListAspect(node, this.m_nameCache.GetName("stroke"), this.m_nameCache.GetName("fill"),
                                         path.Bounds, out pen, out brush);

            graphics.DrawPath(pen, brush, path);
        }

        private void OnAfterProcessPolyNode(PdfGraphics graphics, XmlNode node)
        {
            OnAfterProcessNode(graphics, node);
        }

        private void OnBeforeProcessPathNode(PdfGraphics graphics, XmlNode node)
        {
            OnBeforeProcessNode(graphics, node);
        }

        /// <summary>
        /// An empty or missing d attribute draws nothing. Otherwise the data is parsed into a new
        /// path, which is drawn with stroke and fill resolved against its bounds.
        /// </summary>
        private void OnProcessPathNode(PdfGraphics graphics, XmlNode node)
        {
            string dataValue = "";
            if (node.Attributes.ContainsKey(this.m_nameCache.GetName("d")))
            {
                dataValue = node.Attributes[this.m_nameCache.GetName("d")];
            }

            if (dataValue.Length == 0)
                return;

            PdfPath path = new PdfPath();
            ExecuteStringCommand(path, dataValue);

            PdfPen pen = null;
            PdfBrush brush = null;
            SvgHelper.ListAspect(node, this.m_nameCache.GetName("stroke"), this.m_nameCache.GetName("fill"),
                                         path.Bounds, out pen, out brush);

            graphics.DrawPath(pen, brush, path);
        }

        /// <summary>
        /// Tokenizes SVG path data one character at a time. Digits accumulate into a pending
        /// number, which is completed by a separator, a minus sign, a command letter or the end of
        /// the string. Each command letter applies the previous command to the numbers gathered
        /// since that command, then starts collecting for itself. Characters that no branch
        /// matches, such as '+' or an uppercase E, are skipped.
        /// </summary>
        private void ExecuteStringCommand(PdfPath path, string dataValue)
        {
            // '\0' means no command yet. ApplyPathCommand has no case for it, so numbers before
            // the first command letter are dropped.
            char lastCommand = '\0';
            // Argument buffer for the current command; GrowNumbers doubles it when it is full.
            double[] numbers = new double[1024];
            int numbersIndex = 0;

            // Number state: tmpValue holds all digits as an integer, div is the power of ten for
            // the digits after the point, tmpSign is the sign, and eValue holds the mantissa once
            // an 'e' is seen.
            bool numberStarted = false;
            bool eFound = false;
            double eValue = 0;
            double tmpValue = 0;
            int tmpSign = 1;
            double div = 1;
            bool decimalPointFound = false;

            for (int ri = 0; ri < dataValue.Length; ri++)
            {
                // Checked on every character because at most one number is stored per character,
                // so this keeps room for the next store.
                if (numbersIndex >= numbers.Length)
                    numbers = GrowNumbers(numbers);
                // A command letter ends the pending number and flushes the previous command. For
                // "M10 20L30 40", the L applies M with 10 and 20, and after the loop 30 and 40 are
                // applied to L.
                if (dataValue[ri] == 'M' || dataValue[ri] == 'm' || dataValue[ri] == 'L' || dataValue[ri] == 'l' ||
                    dataValue[ri] == 'H' || dataValue[ri] == 'h' || dataValue[ri] == 'V' || dataValue[ri] == 'v' ||
                    dataValue[ri] == 'C' || dataValue[ri] == 'c' || dataValue[ri] == 'S' || dataValue[ri] == 's' ||
                    dataValue[ri] == 'Q' || dataValue[ri] == 'q' || dataValue[ri] == 'T' || dataValue[ri] == 't' ||
                    dataValue[ri] == 'A' || dataValue[ri] == 'a')
                {
                    if (numberStarted)
                    {
                        // store old number
                        tmpValue = tmpSign * tmpValue / div;
                        if (eFound)
                        {
                            // With an exponent, tmpValue now holds the exponent. "2.5e3" gives
                            // eValue 2.5 and an exponent of 3, so 2.5 * 10^3 = 2500.
                            tmpValue = eValue * Math.Pow(10, tmpValue);
                        }
                        numbers[numbersIndex] = tmpValue;
                        numbersIndex++;

                        tmpValue = 0;
                        tmpSign = 1;
                        div = 1.0;
                        decimalPointFound = false;
                    }
                    numberStarted = false;
                    eFound = false;

                    ApplyPathCommand(path, lastCommand, numbers, numbersIndex);

                    lastCommand = dataValue[ri];
                    numbersIndex = 0;
                }
                // Z applies the pending command, closes the subpath and clears lastCommand, so
                // numbers after a Z are ignored until the next command letter.
                if (dataValue[ri] == 'Z' || dataValue[ri] == 'z')
                {
                    if (numberStarted)
                    {
                        // store old number
                        tmpValue = tmpSign * tmpValue / div;
                        if (eFound)
                        {
                            tmpValue = eValue * Math.Pow(10, tmpValue);
                        }

                        numbers[numbersIndex] = tmpValue;
                        numbersIndex++;

                        tmpValue = 0;
                        tmpSign = 1;
                        div = 1.0;
                        decimalPointFound = false;
                    }
                    numberStarted = false;
                    eFound = false;

                    ApplyPathCommand(path, lastCommand, numbers, numbersIndex);
                    numbersIndex = 0;

                    lastCommand = '\0';
                    path.CloseSubpath();
                }

                // Separators only complete the pending number; they never apply a command.
                if (dataValue[ri] == ' ' || dataValue[ri] == ',' || dataValue[ri] == '\t' || dataValue[ri] == '\n' || dataValue[ri] == '\r')
                {
                    if (numberStarted)
                    {
                        // store old number
                        tmpValue = tmpSign * tmpValue / div;
                        if (eFound)
                        {
                            tmpValue = eValue * Math.Pow(10, tmpValue);
                        }
                        numbers[numbersIndex] = tmpValue;
                        numbersIndex++;

                        tmpValue = 0;
                        tmpSign = 1;
                        div = 1.0;
                        decimalPointFound = false;
                    }
                    numberStarted = false;
                    eFound = false;
                }
                // "12.34" accumulates 1234, with div reaching 100 after the two digits past the
                // point, which yields 12.34 when stored.
                if (dataValue[ri] >= '0' && dataValue[ri] <= '9')
                {
                    numberStarted = true;
                    tmpValue = tmpValue * 10 + (dataValue[ri] - '0');
                    if (decimalPointFound)
                        div *= 10.0;
                }
                // A minus starts a new negative number, so "10-5" stores 10 and then reads -5.
                // Right after an 'e' no number has started, so the minus makes the exponent
                // negative instead: "1e-2" gives 0.01.
                if (dataValue[ri] == '-')
                {
                    if (numberStarted && !eFound)
                    {
                        // store old number
                        numbers[numbersIndex] = tmpSign * tmpValue / div;
                        numbersIndex++;

                        tmpValue = 0;
                        tmpSign = 1;
                        div = 1.0;
                        decimalPointFound = false;
                    }
                    numberStarted = false;
                    tmpSign = -1;
                }
                // The mantissa read so far moves into eValue, and the digits that follow are
                // collected as the exponent. Only lowercase e is recognized.
                if (dataValue[ri] == 'e')
                {
                    if (numberStarted)
                    {
                        eValue = tmpSign * tmpValue / div;

                        tmpValue = 0;
                        tmpSign = 1;
                        div = 1.0;
                        decimalPointFound = false;
                    }
                    numberStarted = false;
                    eFound = true;
                }
                // The point only changes how later digits scale; it does not complete the number.
                if (dataValue[ri] == '.')
                {
                    decimalPointFound = true;
                }
            }
            // Stores a number still in progress at the end of the string, with the same exponent
            // handling as inside the loop.
            if (numberStarted)
            {
                if (numbersIndex >= numbers.Length)
                    numbers = GrowNumbers(numbers);
                // store old number
                tmpValue = tmpSign * tmpValue / div;
                if (eFound)
                {
                    tmpValue = eValue * Math.Pow(10, tmpValue);
                }

                numbers[numbersIndex] = tmpValue;
                numbersIndex++;

                tmpValue = 0;
                tmpSign = 1;
                div = 1.0;
                decimalPointFound = false;
            }

            // The last command is applied only when it has arguments; a trailing Z was already
            // handled inside the loop.
            if (numbersIndex > 0)
            {
                ApplyPathCommand(path, lastCommand, numbers, numbersIndex);
            }
        }

        /// <summary>
        /// Returns a copy with twice the capacity, with the first numbers.Length entries copied
        /// unchanged.
        /// </summary>
        private static double[] GrowNumbers(double[] numbers)
        {
            double[] grown = new double[numbers.Length * 2];
            Array.Copy(numbers, grown, numbers.Length);
            return grown;
        }

        /// <summary>
        /// Applies one command to numbersCount arguments, consuming them in fixed-size groups.
        /// Groups hold 2 numbers for move, line and smooth quadratic, 1 for horizontal and
        /// vertical, 4 for smooth cubic and quadratic, 6 for cubic and 7 for arcs. Trailing numbers
        /// that do not fill a group are ignored, so C with 8 numbers draws one curve. Lowercase
        /// letters call the relative variants, and an unknown command does nothing.
        /// </summary>
        private void ApplyPathCommand(PdfPath path, char command, double[] numbers, int numbersCount)
        {
            switch (command)
            {
                case 'M':
                    // Stepping by numbersCount makes this loop run at most once, starting the
                    // subpath at the first pair; the next loop turns every later pair into a line.
                    // "M 0 0 10 10 20 0" moves to 0,0 and draws lines to 10,10 and 20,0.
                    for (int i = 0; i < numbersCount - 1; i += numbersCount)
                    {
                        path.StartSubpath(numbers[i + 0], numbers[i + 1]);
                    }
                    for (int i = 2; i < numbersCount - 1; i += 2)
                    {
                        path.AddLineTo(numbers[i + 0], numbers[i + 1]);
                    }
                    break;

                // Same as M but relative: the first pair moves relative to the current point, and
                // the later pairs become relative lines.
                case 'm':
                    for (int i = 0; i < numbersCount - 1; i += numbersCount)
                    {
                        path.StartSubpathRelative(numbers[i + 0], numbers[i + 1]);
                    }
                    for (int i = 2; i < numbersCount - 1; i += 2)
                    {
                        path.AddLineToRelative(numbers[i + 0], numbers[i + 1]);
                    }
                    break;

                case 'L':
                    for (int i = 0; i < numbersCount - 1; i += 2)
                    {
                        path.AddLineTo(numbers[i + 0], numbers[i + 1]);
                    }
                    break;
                case 'l':
                    for (int i = 0; i < numbersCount - 1; i += 2)
                    {
                        path.AddLineToRelative(numbers[i + 0], numbers[i + 1]);
                    }
                    break;

                // Each number is a new x. The y is read from the current point for every segment,
                // so the line stays horizontal.
                case 'H':
                    // horizontal line to
                    for (int i = 0; i < numbersCount; i++)
                    {
                        path.AddLineTo(numbers[i + 0], path.CurrentPoint.Y);
                    }
                    break;

                case 'h':
                    for (int i = 0; i < numbersCount; i++)
                    {
                        path.AddLineToRelative(numbers[i + 0], 0);
                    }
                    break;

                // Each number is a new y, with x kept from the current point.
                case 'V':
                    for (int i = 0; i < numbersCount; i++)
                    {
                        path.AddLineTo(path.CurrentPoint.X, numbers[i + 0]);
                    }
                    break;

                case 'v':
                    for (int i = 0; i < numbersCount; i++)
                    {
                        path.AddLineToRelative(0, numbers[i + 0]);
                    }
                    break;

                case 'C':
                    for (int i = 0; i < numbersCount - 5; i += 6)
                    {
                        path.AddBezierTo(numbers[i + 0], numbers[i + 1], numbers[i + 2], numbers[i + 3], numbers[i + 4], numbers[i + 5]);
                    }
                    break;

                case 'c':
                    for (int i = 0; i < numbersCount - 5; i += 6)
                    {
                        path.AddBezierToRelative(numbers[i + 0], numbers[i + 1], numbers[i + 2], numbers[i + 3], numbers[i + 4], numbers[i + 5]);
                    }
                    break;

                case 'S':
                    for (int i = 0; i < numbersCount - 3; i += 4)
                    {
                        path.AddSmoothBezierTo(numbers[i + 0], numbers[i + 1], numbers[i + 2], numbers[i + 3]);
                    }
                    break;

                case 's':
                    for (int i = 0; i < numbersCount - 3; i += 4)
                    {
                        path.AddSmoothBezierToRelative(numbers[i + 0], numbers[i + 1], numbers[i + 2], numbers[i + 3]);
                    }
                    break;

                case 'Q':
                    for (int i = 0; i < numbersCount - 3; i += 4)
                    {
                        path.AddQuadraticBezierTo(numbers[i + 0], numbers[i + 1], numbers[i + 2], numbers[i + 3]);
                    }
                    break;

                case 'q':
                    for (int i = 0; i < numbersCount - 3; i += 4)
                    {
                        path.AddQuadraticBezierToRelative(numbers[i + 0], numbers[i + 1], numbers[i + 2], numbers[i + 3]);
                    }
                    break;

                case 'T':
                    for (int i = 0; i < numbersCount - 1; i += 2)
                    {
                        path.AddSmoothQuadraticBezierTo(numbers[i + 0], numbers[i + 1]);
                    }
                    break;

                case 't':
                    for (int i = 0; i < numbersCount - 1; i += 2)
                    {
                        path.AddSmoothQuadraticBezierToRelative(numbers[i + 0], numbers[i + 1]);
                    }
                    break;

                // Arc arguments come in groups of seven: rx, ry, x-axis rotation, large-arc flag,
                // sweep flag and the end point. Integer division drops a partial group, and a flag
                // counts as true for any nonzero value.
                case 'A':
                case 'a':
                    double[] rect = null;
                    double[] pts = null;
                    PdfMatrix matrix = null;
                    PdfPoint lastPoint = null;

                    // process arcs
                    for (int i = 0; i < numbersCount / 7; i++)
                    {
                        double rx = numbers[7 * i + 0];
                        double ry = numbers[7 * i + 1];
                        double xRot = numbers[7 * i + 2];
                        bool largeArcFlag = numbers[7 * i + 3] != 0 ? true : false;
                        bool sweepFlag = numbers[7 * i + 4] != 0 ? true : false;
                        double eX = numbers[7 * i + 5];
                        double eY = numbers[7 * i + 6];

                        // A zero radius on either axis gives a straight line to the end point.
                        if (rx == 0 || ry == 0) // straight line
                        {
                            path.AddLineTo(eX, eY);
                            continue;
                        }

                        // For the relative form, the end point is offset by the current point
                        // before the arc helper is called.
                        lastPoint = new PdfPoint(eX, eY);
                        if (command == 'a')
                        {
                            lastPoint.X = path.CurrentPoint.X + lastPoint.X;
                            lastPoint.Y = path.CurrentPoint.Y + lastPoint.Y;
                        }
                        // The helper's result is read by position. Entries 0 and 1 are doubled
                        // into the size passed to ArcCurvePoints, entries 2 and 3 serve as the
                        // rotation pivot, and entries 4 and 5 are passed negated.
                        rect = SvgHelper.ViewDirectory(path.CurrentPoint, lastPoint, rx, ry, xRot, largeArcFlag, sweepFlag);
                        eX = rect[2] - rect[0];
                        eY = rect[3] - rect[1];
                        double nWidth = rect[0] * 2;
                        double nHeight = rect[1] * 2;
                        double nx = -rect[4];
                        double ny = -rect[5];

                        pts = ContentStreamBuilder.ArcCurvePoints(eX, eY, nWidth, nHeight, nx, ny);

                        // The three matrices rotate the generated points by xRot about rect[2],
                        // rect[3]: they move the pivot to the origin, rotate, and move it back.
                        // The order matters, because rotating first would turn the points about
                        // the origin instead.
                        matrix = new PdfMatrix();
                        matrix.Translate(-rect[2], -rect[3]);
                        matrix.TransformPoints(pts);
                        matrix = new PdfMatrix();
                        matrix.Rotate(xRot);
                        matrix.TransformPoints(pts);
                        matrix = new PdfMatrix();
                        matrix.Translate(rect[2], rect[3]);
                        matrix.TransformPoints(pts);
                        // The points come in groups of eight: a start point joined to the path
                        // with a line, then two control points and an end point for a cubic
                        // Bézier.
                        for (int k = 0; k < pts.Length; k += 8)
                        {
                            path.AddLineTo(pts[k + 0], pts[k + 1]);
                            path.AddBezierTo(pts[k + 2], pts[k + 3], pts[k + 4], pts[k + 5], pts[k + 6], pts[k + 7]);
                        }
                    }
                    break;
            }
        }

        private void OnAfterProcessPathNode(PdfGraphics graphics, XmlNode node)
        {
            OnAfterProcessNode(graphics, node);
        }

        private void OnBeforeProcessTextNode(PdfGraphics graphics, XmlNode node)
        {
            OnBeforeProcessNode(graphics, node);
        }

        /// <summary>
        /// Draws each child of the text element in turn, starting at the element's x and y. Each
        /// child's returned size advances the position, so the next child starts after the previous
        /// string plus its dx, and dy offsets accumulate down the chain.
        /// </summary>
        private void OnProcessTextNode(PdfGraphics graphics, XmlNode node)
        {
            double x = SvgHelper.SelectProcess(node, this.m_nameCache.GetName("x"), 0);
            double y = SvgHelper.SelectProcess(node, this.m_nameCache.GetName("y"), 0);

            PdfSize rWidth = new PdfSize(0, 0);
            // render text
            for (int i = 0; i < node.ChildNodes.Count; i++)
            {
                rWidth = DrawStringOrTextPathFromNode(graphics, node.ChildNodes[i], x, y);
                x += rWidth.Width;
                y += rWidth.Height;
            }
        }

        private void OnAfterProcessTextNode(PdfGraphics graphics, XmlNode node)
        {
            OnAfterProcessNode(graphics, node);
        }

        /// <summary>
        /// Draws one child string and returns how far the position should move. The child's
        /// transform, if any, is applied inside a saved state. Its x and y override the inherited
        /// position, then dx and dy are added. When no positive font size is found, nothing is
        /// drawn and a zero size is returned.
        /// </summary>
        private PdfSize DrawStringOrTextPathFromNode(PdfGraphics graphics, XmlNode node, double x, double y)
        {
            PdfMatrix matrix = SvgHelper.ClearPartition(node, this.m_nameCache.GetName("transform"));
            if (matrix != null)
            {
                graphics.SaveGraphicsState();
                graphics.MultiplyTransform(matrix.M11, matrix.M12, matrix.M21, matrix.M22, matrix.TX, matrix.TY);
            }

            PdfSize retWidth = new PdfSize(0, 0);

            // The position passed in is the fallback, so a child without its own x or y continues
            // from where the previous child ended.
            x = SvgHelper.SelectProcess(node, this.m_nameCache.GetName("x"), x);
            y = SvgHelper.SelectProcess(node, this.m_nameCache.GetName("y"), y);
            double dx = SvgHelper.SelectProcess(node, this.m_nameCache.GetName("dx"), 0);
            double dy = SvgHelper.SelectProcess(node, this.m_nameCache.GetName("dy"), 0);
            x += dx;
            y += dy;

            string fontSize = SvgHelper.DisableView(node, this.m_nameCache.GetName("font-size"));
            double fontSizeNumber = 0;
            // Conversion runs only for a non-empty font-size string. With no usable size the
            // number stays 0 and the text is skipped.
            if (fontSize.Length > 0)
            {
                fontSizeNumber = SvgHelper.CloseDialog(fontSize, fontSizeNumber);
            }
            if (fontSizeNumber > 0)
            {
                PdfStringHorizontalAlign rdAlign = PdfStringHorizontalAlign.Left;
                PdfStringVerticalAlign rdVAlign = PdfStringVerticalAlign.Bottom;

                string textAnchor = SvgHelper.DisableView(node, this.m_nameCache.GetName("text-anchor"));
                // Text anchor start, middle and end map to left, centre and right alignment; any
                // other value keeps the left default.
                switch (textAnchor)
                {
                    case "start":
                        rdAlign = PdfStringHorizontalAlign.Left;
                        break;
                    case "middle":
                        rdAlign = PdfStringHorizontalAlign.Center;
                        break;
                    case "end":
                        rdAlign = PdfStringHorizontalAlign.Right;
                        break;
                }

                // select font
                PdfFont font = this.regularFont;
                // Italic comes from italic or oblique. Bold comes from bold, bolder, or the
                // weights 600 to 900 written as those exact strings. "500", "normal" or an absent
                // weight keep the regular face.
                string fontStyle = SvgHelper.DisableView(node, this.m_nameCache.GetName("font-style"));
                bool italic = fontStyle == "italic" || fontStyle == "oblique" ? true : false;
                string fontWeight = SvgHelper.DisableView(node, this.m_nameCache.GetName("font-weight"));
                bool fontWeightBold = fontWeight == "bold" || fontWeight == "bolder" ||
                                      fontWeight == "600" || fontWeight == "700" ||
                                      fontWeight == "800" || fontWeight == "900" ? true : false;
                if (fontWeightBold && italic != false)
                {
                    font = this.boldItalicFont;
                }
                else if (fontWeightBold)
                {
                    font = this.boldFont;
                }
                else if (italic)
                {
                    font = this.italicFont;
                }

                // The chosen default font is shared by all text, so its size is set for this
                // string and restored afterwards.
                double origSize = font.Size;
                font.Size = fontSizeNumber;

                // text decoration
                string txtDeco = SvgHelper.DisableView(node, this.m_nameCache.GetName("text-decoration"));
                // Decoration flags are set on the shared font and cleared after drawing, so they
                // do not carry into later strings.
                switch (txtDeco)
                {
                    case "underline":
                        font.Underline = true;
                        break;
                    case "line-through":
                        font.Strikethrough = true;
                        break;
                }

                // style
                PdfPen pen = null;
                PdfBrush brush = null;

                // The style bounds start at the text position, span the content's width at the new
                // size, and take the font size as their height.
                SvgHelper.ListAspect(node, this.m_nameCache.GetName("stroke"), this.m_nameCache.GetName("fill"),
                    new PdfVisualRectangle(x, y, font.GetTextWidth(node.Content), fontSizeNumber), out pen, out brush);

                // finally draw
                PdfStringLayoutOptions layout = new PdfStringLayoutOptions();
                layout.X = x;
                layout.Y = y;
                layout.HorizontalAlign = rdAlign;
                layout.VerticalAlign = rdVAlign;

                PdfStringAppearanceOptions appearance = new PdfStringAppearanceOptions();
                appearance.Font = font;
                appearance.Brush = brush;
                appearance.Pen = pen;

                // A space is appended both when drawing and when measuring, so consecutive
                // children are separated by one space width.
                graphics.DrawString(node.Content + " ", appearance, layout);

                double fsWidth = font.GetTextWidth(node.Content + " ");
                // Advance example: dx 2 and a measured width of 30 for the content plus its space
                // return a width of 32, which the caller adds to x.
                retWidth.Width = dx + fsWidth;
                retWidth.Height = dy;

                // Underline and Strikethrough are reset to false rather than to their earlier
                // values.
                font.Size = origSize;
                font.Underline = false;
                font.Strikethrough = false;
            }

            // The restore is keyed on the transform attribute being present, the same attribute
            // whose parsed matrix triggered the save at the top.
            if (node.Attributes.ContainsKey(this.m_nameCache.GetName("transform")))
            {
                graphics.RestoreGraphicsState();
            }

            return retWidth;
        }

        /// <summary>
        /// Shared before hook for shapes and text. It saves state only when the node has a
        /// transform or a clip, and marks the node in m_restoreList so OnAfterProcessNode restores
        /// it exactly once. Nodes with neither draw in their parent's state.
        /// </summary>
        private void OnBeforeProcessNode(PdfGraphics graphics, XmlNode node)
        {
            PdfMatrix matrix = SvgHelper.ClearPartition(node, this.m_nameCache.GetName("transform"));
            XmlNode xClip = SvgHelper.DisableActivator(node, this.m_nameCache.GetName("clip-path"));

            if (matrix != null || xClip != null)
            {
                graphics.SaveGraphicsState();

                // we need to mark that context for unstacking
                this.m_restoreList[node] = true;
            }

            // The transform is applied before the clip, so the clip path is interpreted in the
            // node's transformed coordinates.
            if (matrix != null)
            {
                graphics.MultiplyTransform(matrix.M11, matrix.M12, matrix.M21, matrix.M22, matrix.TX, matrix.TY);
            }

            if (xClip != null)
            {
                SetupClipping(graphics, node, xClip);
            }
        }

        /// <summary>
        /// Restores only for nodes marked by OnBeforeProcessNode, then removes the mark so a node
        /// reached again later starts clean.
        /// </summary>
        private void OnAfterProcessNode(PdfGraphics graphics, XmlNode node)
        {
            if (this.m_restoreList.ContainsKey(node))
            {
                graphics.RestoreGraphicsState();
                this.m_restoreList.Remove(node);
            }
        }

        /// <summary>
        /// Builds one clip path from the direct path and rect children of the referenced clipPath
        /// element and sets it on the current graphics state, which the caller has already saved.
        /// Other child elements are ignored, and rect children follow the same radius rules as
        /// drawn rectangles.
        /// </summary>
        private void SetupClipping(PdfGraphics graphics, XmlNode node, XmlNode clipNode)
        {
            XmlNode topNode = null;

            PdfPath clip = new PdfPath();
            // build clip path
            for (int i = 0; i < clipNode.ChildNodes.Count; i++)
            {
                topNode = clipNode.ChildNodes[i];
                // accept only <path> and of <rect> elements as parent clipping
                if (topNode.Name.Value == "path")
                {
                    String clipData = null;
                    // Path children reuse the path data parser and append into the same clip path,
                    // so several children combine into one clip.
                    topNode.Attributes.TryGetValue(this.m_nameCache.GetName("d"), out clipData);
                    if (clipData != null)
                        ExecuteStringCommand(clip, clipData);
                }
                if (topNode.Name.Value == "rect")
                {
                    double x = SvgHelper.SelectProcess(topNode, this.m_nameCache.GetName("x"), 0);
                    double y = SvgHelper.SelectProcess(topNode, this.m_nameCache.GetName("y"), 0);
                    double rWidth = SvgHelper.SelectProcess(topNode, this.m_nameCache.GetName("width"), 0);
                    double rHeight = SvgHelper.SelectProcess(topNode, this.m_nameCache.GetName("height"), 0);
                    double rx = SvgHelper.SelectProcess(topNode, this.m_nameCache.GetName("rx"), 0);
                    double ry = SvgHelper.SelectProcess(topNode, this.m_nameCache.GetName("ry"), 0);

                    if (rWidth > 0 && rHeight > 0)
                    {
                        if (rx > 0 || ry > 0)
                        {
                            if (rx <= 0)
                                rx = ry;
                            if (ry <= 0)
                                ry = rx;
                            if (rx > rWidth / 2.0)
                                rx = rWidth / 2.0;
                            if (ry > rHeight / 2.0)
                                ry = rHeight / 2.0;
                            clip.AddRoundRectangle(x, y, rWidth, rHeight, rx * 2, ry * 2);
                        }
                        else
                        {
                            clip.AddRectangle(x, y, rWidth, rHeight);
                        }
                    }
                }
            }

            // try <clipPath> node
            String clipRuleValue = null;
            // A clip-rule on the clipPath element wins; otherwise the rule is looked up for the
            // clipped node. "evenodd" selects even-odd filling, and every other value, including
            // none, selects nonzero winding.
            clipNode.Attributes.TryGetValue(this.m_nameCache.GetName("clip-rule"), out clipRuleValue);
            if (clipRuleValue == null)
            {
                clipRuleValue = SvgHelper.DisableView(node, this.m_nameCache.GetName("clip-rule"));
            }

            graphics.SetClip(clip, clipRuleValue == "evenodd" ? PdfFillMode.EvenOdd : PdfFillMode.NonZeroWinding);
        }
        #endregion processing node methods

        #endregion private methods
    }
}
