using System;
using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.FlowDocument
{
    public abstract partial class PdfFlowContent
    {
        /// <summary>
        /// Both margin sets start as fresh objects, so they are never null. The setters below keep
        /// that rule.
        /// </summary>
        public PdfFlowContent()
        {
            m_InnerMargins = new PdfFlowContentMargins();
            m_OuterMargins = new PdfFlowContentMargins();
        }

        public PdfFlowContentMargins InnerMargins
        {
            get
            {
                return m_InnerMargins;
            }

            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("InnerMargins");
                }

                m_InnerMargins = value;
            }
        }

        public PdfFlowContentMargins OuterMargins
        {
            get
            {
                return m_OuterMargins;
            }

            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("OuterMargins");
                }

                m_OuterMargins = value;
            }
        }

        public PdfBrush Background
        {
            get
            {
                return m_Background;
            }

            set
            {
                m_Background = value;
            }
        }

        public string DestinationName
        {
            get
            {
                return m_DestinationName;
            }

            set
            {
                m_DestinationName = value;
            }
        }

        /// <summary>
        /// Gets the height the content takes when laid out at the given width, outer margins included.
        /// </summary>
        /// <param name="width">The width available for the content.</param>
        /// <returns>The content height.</returns>
        public abstract double GetContentHeight(double width);

        /// <summary>
        /// Splits the content into the part that fits the given space (slot 0) and the rest for the
        /// next area (slot 1). The base does not split: content that fits goes whole into slot 0,
        /// otherwise whole into slot 1.
        /// </summary>
        internal virtual PdfFlowContent[] Split(double availableWidth, double availableHeight)
        {
            PdfVisualRectangle[] bounds = { new PdfVisualRectangle(), new PdfVisualRectangle(), new PdfVisualRectangle() };
            double usedHeight = 0;

            BeginLayout();
            bool fits = Layout(0, 0, availableWidth, availableHeight, bounds, ref usedHeight) == 1;
            return fits ? new PdfFlowContent[] { this, null } : new PdfFlowContent[] { null, this };
        }

        /// <summary>
        /// Items default to near alignment unless a derived type overrides this.
        /// </summary>
        internal virtual PdfGraphicAlign GetAlignment()
        {
            return PdfGraphicAlign.Near;
        }

        internal virtual void BeginLayout()
        {
        }

        /// <summary>
        /// The base returns 1 and leaves usedHeight unchanged. Derived types decide what the number
        /// means.
        /// </summary>
        internal virtual int Layout(double x, double y, double width, double height, PdfVisualRectangle[] excludedAreas, ref double usedHeight)
        {
            return 1;
        }

        internal virtual void Draw(PdfGraphics graphics, double x, double y, double width, double height, PdfVisualRectangle[] excludedAreas)
        {
        }

        /// <summary>
        /// Clearing the cached width makes the next height query recompute rather than reuse a
        /// value measured at another width.
        /// </summary>
        internal double ResolveBookmark(double width)
        {
            widthForContentHeight = 0;
            return GetContentHeight(width);
        }

        protected double contentHeight;
        protected double widthForContentHeight;
        private PdfFlowContentMargins m_InnerMargins;
        private PdfFlowContentMargins m_OuterMargins;
        private PdfBrush m_Background;
        private string m_DestinationName;
    }
}
