/*
 * Manages the content streams that page drawing writes into. A primary stream saves the graphics
 * state and applies the page rotation, the current stream receives drawing, and an end stream
 * restores the state. SetToPage rebuilds the primary stream from scratch. AfterGraphicsGroupEnd
 * empties the page's Contents array and starts a new current stream, while Compress flate-encodes
 * the current stream and continues in a fresh one placed right after it. BeginOptionalContentGroup
 * registers a group and opens its marked section; each call needs a matching
 * EndOptionalContentGroup.
 */
using System;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Pcl;
using Mivoza.Pdf.Graphics.OptionalContent;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Provides access to drawing methods on Pdf page contents.
    /// </summary>
    public class PdfPageGraphics : PdfGraphics
    {
        /// <summary>
        /// _primary holds the state-saving and rotation prefix, and _endContent holds the closing
        /// restore.
        /// </summary>
        PdfCosStream _primary, _endContent;

        internal PdfPageGraphics(PdfPage page)
            : base(page)
        {
            _primary = new PdfCosStream();
            _primary.InternalStream = new PdfBlockStream();
            _primary.RebuildTreeNode = true;
            _endContent = new PdfCosStream();
            _endContent.InternalStream = new PdfBlockStream();
            _endContent.RebuildTreeNode = true;
            // This " Q" restore pairs with the " q" save that SetToPage writes into _primary.
            PdfSyntaxWriter.WriteText(_endContent.InternalStream, " Q\n");
        }

        internal PdfCosStream BeginContent
        {
            get { return _primary; }
            set { _primary = value; }
        }

        internal PdfCosStream EndContent
        {
            get { return _endContent; }
            set { _endContent = value; }
        }

        internal void SetToPage(PdfStandardRectangle rectangle)
        {
            // Resetting both position and length makes repeated calls replace the prefix instead
            // of appending a second save and rotation.
            _primary.InternalStream.Position = 0;
            _primary.InternalStream.SetLength(0);
            PdfSyntaxWriter.WriteText(_primary.InternalStream, " q\n");
            var rotation = ((PdfPage)graphicsContainer).Rotation;
            // The rotation is read from the page and applied with the rectangle's corners, so the
            // prefix must be rebuilt whenever the rectangle or rotation changes.
            ContentStreamBuilder.RotateToPage(_primary.InternalStream, rectangle.LLX, rectangle.LLY, rectangle.URX, rectangle.URY, rotation);
        }

        internal override void AfterGraphicsGroupEnd()
        {
            var page = (PdfPage)graphicsContainer;
            page.InGraphicsGroup = false;
            // Before the Contents array is rebuilt, the page leaves group mode, drops this
            // graphics object and moves later drawing under the existing content.
            page.SetGraphicsPosition(PdfPageGraphicsPosition.UnderExistingPageContent);
            page.Graphics = null;

            var contents = (PdfCosArray)graphicsContainer.ContentStreamContainer[PdfNames.Contents];
            // Clearing discards every stream the array held, leaving the new empty stream as the
            // only content.
            contents.Clear();
            ContentStream = new PdfCosStream();
            ContentStream.InternalStream = new PdfBlockStream();
            ContentStream.RebuildTreeNode = true;
            contents.Add(ContentStream);
        }

        public void Compress()
        {
            ContentStream[PdfNames.Filter] = PdfNames.FlateDecode;
            ContentStream.InternalStream = StreamFilters.FlateEncode(ContentStream.InternalStream);
            var contents = (PdfCosArray)graphicsContainer.ContentStreamContainer[PdfNames.Contents];
            // The new stream is inserted right after the encoded one, so drawing order is kept and
            // later drawing stays uncompressed and writable.
            int z = contents.IndexOf(ContentStream);
            ContentStream = new PdfCosStream();
            ContentStream.InternalStream = new PdfBlockStream();
            ContentStream.RebuildTreeNode = true;
            contents.Insert(z + 1, ContentStream);
        }

        public void BeginOptionalContentGroup(PdfOptionalContentGroup ocg)
        {
            var page = (PdfPage)graphicsContainer;
            // The group must be added to the document's properties, so a page outside a document
            // is rejected before anything is changed.
            if (page.Document == null)
            {
                throw new InvalidOperationException("The page must be included in a document before creating optional content.");
            }
            var resources = (PdfCosDictionary)graphicsContainer.ContentStreamContainer[PdfNames.Resources];
            if (resources == null)
            {
                resources = new PdfCosDictionary();
                graphicsContainer.ContentStreamContainer[PdfNames.Resources] = resources;
            }
            var properties = resources[PdfNames.Properties] as PdfCosDictionary;
            if (properties == null)
            {
                properties = new PdfCosDictionary();
                resources[PdfNames.Properties] = properties;
            }
            // The group is stored under its resource name in the page's Properties resource, which
            // is the name the BDC marker written below refers to.
            properties[ocg.ResourceName] = ocg.CosDictionary;
            // As when a page with groups is added, the document gets its properties on first use.
            if (page.Document.OptionalContentProperties == null)
            {
                page.Document.OptionalContentProperties = new PdfOptionalContentProperties();
            }
            page.Document.OptionalContentProperties.OcgList.Add(ocg);
            if (page.OptionalContentGroups.IndexOf(ocg) == -1)
            {
                // The group list is only opened for changes around this single Add and is then
                // locked again.
                page.OptionalContentGroups.AllowChanges = true;
                page.OptionalContentGroups.Add(ocg);
                page.OptionalContentGroups.AllowChanges = false;
            }

            ContentStreamBuilder.BeginOptionalContent(ContentStream.InternalStream, ocg.ResourceName);
        }

        public void EndOptionalContentGroup()
        {
            // This closes the marked section opened by BeginOptionalContentGroup in the same
            // current stream.
            ContentStreamBuilder.EndMarkedContent(ContentStream.InternalStream);
        }
    }
}
