/*
 * Removes page content inside chosen rectangles by re-parsing the page's content streams through a
 * ContentStreamRedactor, then optionally paints filled rectangles or annotation overlays over the
 * cleared areas. Callers either redact one area at a time, which applies at once, or call
 * BeginRedaction, queue several areas with RedactArea, and commit them with ApplyRedaction. The
 * three parallel lists hold the area, fill color and content type for each queued entry, index by
 * index. All public paths end in ApplyRedactionAreas, which rewrites the page's Contents array in
 * place.
 */
using System;
using System.Collections.Generic;
using Mivoza.Pdf.Annotations;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Redaction
{
    /// <summary>
    /// Redacts one page; the page is fixed at construction, and queued state lives in the instance
    /// between calls.
    /// </summary>
    public class PdfContentRedactor
    {
        private PdfPage page;
        /// <summary>
        /// Areas are stored in page coordinates, converted from visual ones when queued; the same
        /// index in redactionColors and redactionTypes belongs to each area.
        /// </summary>
        private List<PdfStandardRectangle> redactionAreas;
        /// <summary>
        /// A null entry means the area is cleared without painting a rectangle over it.
        /// </summary>
        private List<PdfColor> redactionColors;
        private List<PdfContentRedactType> redactionTypes;
        /// <summary>
        /// While true, RedactArea only queues entries; while false, each RedactArea call applies
        /// immediately.
        /// </summary>
        private bool redactionStarted;

        public PdfContentRedactor(PdfPage page)
        {
            this.page = page;
            this.redactionStarted = false;
            this.redactionAreas = new List<PdfStandardRectangle>();
            this.redactionColors = new List<PdfColor>();
            this.redactionTypes = new List<PdfContentRedactType>();
        }

        public void BeginRedaction()
        {
            this.redactionStarted = true;
        }

        /// <summary>
        /// Commits every area queued since BeginRedaction and returns to immediate mode; the lists
        /// are not emptied here but by the next RedactArea call made outside a batch.
        /// </summary>
        public void ApplyRedaction()
        {
            if (!this.redactionStarted || this.redactionAreas.Count == 0)
            {
                throw new InvalidOperationException("Redaction has not been initialized or no redaction areas have been created.");
            }
            this.ApplyRedactionAreas(this.redactionAreas, this.redactionColors, this.redactionTypes);
            // Resetting the flag means a second ApplyRedaction without a new BeginRedaction
            // throws.
            this.redactionStarted = false;
        }

        /// <summary>
        /// Clears text and images in the area (the default from the overload below) and paints
        /// nothing over it.
        /// </summary>
        public void RedactArea(PdfVisualRectangle redactionArea)
        {
            this.RedactArea(redactionArea, (PdfColor) null);
        }

        public void RedactArea(PdfVisualRectangle redactionArea, PdfColor redactionColor)
        {
            this.RedactArea(redactionArea, redactionColor, PdfContentRedactType.Text | PdfContentRedactType.Image);
        }

        /// <summary>
        /// In a batch, the entry is only queued; otherwise it replaces any leftover entries and is
        /// applied alone.
        /// </summary>
        public void RedactArea(PdfVisualRectangle redactionArea, PdfColor redactionColor, PdfContentRedactType contentRedactType)
        {
            // Outside a batch, entries left from an earlier ApplyRedaction are dropped so that
            // they are not applied twice.
            if (!this.redactionStarted)
            {
                this.redactionAreas.Clear();
                this.redactionColors.Clear();
                this.redactionTypes.Clear();
            }
            PdfStandardRectangle area = PageHelper.VisualToPage(redactionArea, this.page);
            this.redactionAreas.Add(area);
            this.redactionColors.Add(redactionColor);
            this.redactionTypes.Add(contentRedactType);
            if (this.redactionStarted)
            {
                return;
            }
            this.ApplyRedactionAreas(this.redactionAreas, this.redactionColors, this.redactionTypes);
        }

        /// <summary>
        /// Redacts the area of every redaction annotation on the page in one content pass, then
        /// draws each annotation's overlay appearance on top.
        /// </summary>
        public void RedactAnnotations()
        {
            List<PdfStandardRectangle> areas = new List<PdfStandardRectangle>();
            List<PdfColor> colors = new List<PdfColor>();
            List<PdfContentRedactType> types = new List<PdfContentRedactType>();
            List<PdfRedactionAnnotation> annotations = new List<PdfRedactionAnnotation>();
            for (int i = 0; i < this.page.Annotations.Count; i++)
            {
                PdfRedactionAnnotation annotation = this.page.Annotations[i] as PdfRedactionAnnotation;
                if (annotation != null)
                {
                    areas.Add(annotation.Rectangle);
                    // No fill color is used because the overlay form drawn below covers the area
                    // instead.
                    colors.Add(null);
                    types.Add(PdfContentRedactType.Text | PdfContentRedactType.Image);
                    annotations.Add(annotation);
                }
            }
            // The content pass runs first so that the overlays drawn afterwards are not themselves
            // removed.
            this.ApplyRedactionAreas(areas, colors, types);
            for (int i = 0; i < annotations.Count; i++)
            {
                PdfCosStream appearance = annotations[i].CreateOverlayStream();
                PdfFormXObject form = new PdfFormXObject(appearance);
                PdfVisualRectangle rectangle = annotations[i].VisualRectangle;
                this.page.Graphics.DrawFormXObject(form, rectangle.Left, rectangle.Top, rectangle.Width, rectangle.Height);
            }
        }

        /// <summary>
        /// Single-annotation form of RedactAnnotations; the annotation must be on this page, since
        /// its rectangle is applied to this page's content.
        /// </summary>
        public void RedactAnnotation(PdfRedactionAnnotation redactionAnnotation)
        {
            if (redactionAnnotation == null)
            {
                throw new ArgumentNullException("redactionAnnotation");
            }
            if (redactionAnnotation.Page != this.page)
            {
                throw new ArgumentException("The redaction annotation does not belong to current page.");
            }
            List<PdfStandardRectangle> areas = new List<PdfStandardRectangle>();
            areas.Add(redactionAnnotation.Rectangle);
            List<PdfColor> colors = new List<PdfColor>();
            colors.Add(null);
            List<PdfContentRedactType> types = new List<PdfContentRedactType>();
            types.Add(PdfContentRedactType.Text | PdfContentRedactType.Image);
            this.ApplyRedactionAreas(areas, colors, types);
            PdfCosStream appearance = redactionAnnotation.CreateOverlayStream();
            PdfFormXObject form = new PdfFormXObject(appearance);
            PdfVisualRectangle rectangle = redactionAnnotation.VisualRectangle;
            this.page.Graphics.DrawFormXObject(form, rectangle.Left, rectangle.Top, rectangle.Width, rectangle.Height);
        }

        /// <summary>
        /// The three lists must be the same length; areas and types go to the parser's
        /// RedactionScope, while colors are used only for the rectangles painted at the end.
        /// </summary>
        private void ApplyRedactionAreas(List<PdfStandardRectangle> areas, List<PdfColor> colors, List<PdfContentRedactType> types)
        {
            // Content is re-parsed only when the Contents entry is an array; otherwise only the
            // colored rectangles below are drawn.
            PdfCosArray contents = this.page.ContentStreamContainer[PdfNames.Contents] as PdfCosArray;
            if (contents != null)
            {
                ContentStreamRedactor parser = new ContentStreamRedactor();
                RedactionScope context = new RedactionScope(this.page.ContentStreamContainer);
                context.ClearPartition.AddRange(areas);
                context.DisableView.AddRange(types);
                parser.Context = context;
                // Buffers the decoded bytes of consecutive streams that are not handled alone;
                // firstPendingIndex and pendingCount record where that run sits in the array.
                PdfBlockStream pendingContent = new PdfBlockStream();
                int index = 0;
                int firstPendingIndex = -1;
                int pendingCount = 0;
                do
                {
                    PdfCosStream stream = contents[index] as PdfCosStream;
                    if (stream != null)
                    {
                        // Streams failing this test are gathered into pendingContent, because a
                        // content fragment may not be parseable alone; the gathered run is parsed
                        // as one stream when the next passing stream or the array end is reached.
                        if (stream.RebuildTreeNode)
                        {
                            // Example: for [A, B, C, D] where B and C go to the buffer, reaching D
                            // merges B and C into one stream at index 1, giving [A, M, D].
                            if (pendingContent.Position > 0L)
                            {
                                pendingContent.Position = 0L;
                                parser.LoadPane = new PdfBlockStream();
                                parser.ParseContent(pendingContent, true, true);
                                parser.LoadPane.Position = 0L;
                                stream = new PdfCosStream();
                                stream[PdfNames.Filter] = PdfNames.FlateDecode;
                                stream.InternalStream = StreamFilters.FlateEncode((System.IO.Stream) parser.LoadPane);
                                // Removing at the same index repeatedly removes the whole run,
                                // because each removal shifts the next member down.
                                while (pendingCount > 0)
                                {
                                    contents.RemoveAt(firstPendingIndex);
                                    pendingCount--;
                                }
                                contents.Insert(firstPendingIndex, stream);
                                // Moves the index back to the merged stream; the increment below
                                // then lands on the current stream (D in the example), which is
                                // parsed on the next pass rather than here.
                                index = firstPendingIndex;
                                firstPendingIndex = -1;
                                // Empties the buffer so the next run starts fresh.
                                pendingContent.SetLength(0L);
                            }
                            else
                            {
                                parser.LoadPane = new PdfBlockStream();
                                parser.ParseContent(stream.DecodedStream, true, true);
                                parser.LoadPane.Position = 0L;
                                // A stream that had a Filter entry receives Flate-encoded output;
                                // one without a filter receives the parser's output unencoded.
                                if (stream[PdfNames.Filter] != null)
                                {
                                    stream.InternalStream = StreamFilters.FlateEncode((System.IO.Stream) parser.LoadPane);
                                }
                                else
                                {
                                    stream.InternalStream = parser.LoadPane;
                                }
                            }
                        }
                        else
                        {
                            // Only the first stream of a run sets the start index, so later
                            // members keep it pointing at the run's head.
                            if (firstPendingIndex == -1)
                            {
                                firstPendingIndex = index;
                            }
                            stream.DecodedStream.WriteTo(pendingContent);
                            pendingCount++;
                        }
                    }
                    index++;
                }
                while (index < contents.Length);
                // A run that reaches the end of the array has no later stream to trigger its
                // merge, so it is parsed and replaced here.
                if (pendingContent.Position > 0L)
                {
                    pendingContent.Position = 0L;
                    parser.LoadPane = new PdfBlockStream();
                    parser.ParseContent(pendingContent, true, true);
                    parser.LoadPane.Position = 0L;
                    PdfCosStream merged = new PdfCosStream();
                    merged[PdfNames.Filter] = PdfNames.FlateDecode;
                    merged.InternalStream = StreamFilters.FlateEncode((System.IO.Stream) parser.LoadPane);
                    while (pendingCount > 0)
                    {
                        contents.RemoveAt(firstPendingIndex);
                        pendingCount--;
                    }
                    contents.Insert(firstPendingIndex, merged);
                }
            }
            // A single brush is reused; only its color changes per area.
            PdfBrush brush = new PdfBrush();
            for (int i = 0; i < areas.Count; i++)
            {
                // Areas queued with a null color, including every annotation-driven area, get no
                // rectangle.
                if (colors[i] != null)
                {
                    // Converts back to visual coordinates because the drawing call takes visual
                    // positions.
                    PdfVisualRectangle rectangle = PageHelper.PageToVisual(areas[i], this.page);
                    brush.Color = colors[i];
                    this.page.Graphics.DrawRectangle(brush, rectangle.Left, rectangle.Top, rectangle.Width, rectangle.Height);
                }
            }
        }
    }
}
