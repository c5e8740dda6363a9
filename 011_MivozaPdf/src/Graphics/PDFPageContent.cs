/*
 * Builds a form XObject from a page dictionary so that a page's content can be treated as one
 * reusable form. The page's content streams are gathered into one stream, the page resources are
 * attached, and the crop box (or, failing that, the media box) becomes the bounding box. The
 * /Rotate value chooses a matrix that moves that box to the origin and undoes the rotation. The
 * size of the upright result is stored under custom keys, which the Width and Height overrides
 * read back.
 */
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics
{
    /// <summary>
    /// Represents Page Content that is associated with PdfPage. 
    /// PdfPageContent derives from PdfFormXObject.
    /// </summary>
    public class PdfPageContent : PdfFormXObject
    {
        internal PdfPageContent(PdfCosDictionary pageDictionary)
            : base(new PdfCosStream())
        {
            // The "N" format yields 32 hex digits with no hyphens, so each instance gets its own
            // form name.
            string subTypeName = System.Guid.NewGuid().ToString("N").ToUpper();

            ContentStreamContainer[PdfNames.Subtype] = PdfNames.Form;
            ContentStreamContainer[PdfNames.Name] = new PdfCosName("/PageContent_" + subTypeName);

            LoadFromPage(pageDictionary);
        }

        private void LoadFromPage(PdfCosDictionary pageDictionary)
        {
            PdfCosArray contents = null;

            // /Contents may hold one stream or an array of streams; both cases are normalized into
            // an array, which is empty when the key is missing.
            PdfCosStream contentStream = pageDictionary[PdfNames.Contents] as PdfCosStream;

            if (contentStream == null)
            {
                contents = pageDictionary[PdfNames.Contents] as PdfCosArray;

                if (contents == null)
                {
                    contents = new PdfCosArray();
                }
            }
            else
            {
                contents = new PdfCosArray();
                contents.Add(contentStream);
            }

            PdfCosArray mediaBox = pageDictionary[PdfNames.MediaBox] as PdfCosArray;

            PdfCosArray cropBox = pageDictionary[PdfNames.CropBox] as PdfCosArray;

            if (cropBox == null)
            {
                cropBox = mediaBox;
            }

            //this must be stream dictionary because we need to update content stream length after decompression.
            PdfCosStream targetStream = ContentStreamContainer as PdfCosStream;

            targetStream[PdfNames.Type] = PdfNames.XObject;
            targetStream[PdfNames.Subtype] = PdfNames.Form;
            targetStream[PdfNames.BBox] = cropBox;

            // Several content streams must be decoded and joined into one new stream, because the
            // form XObject can hold only one. An empty contents array takes neither branch.
            if (contents.Length > 1)
            {
                //use memory stream to copy and concatenate contents

                targetStream.InternalStream = new PdfBlockStream();

                for (int i = 0; i < contents.Length; i++)
                {
                    contentStream = contents[i] as PdfCosStream;

                    // Each stream is decoded before joining so the whole is re-encoded once at
                    // 951; the space written after it keeps the last token of one stream from
                    // running into the first token of the next.
                    contentStream.DecodedStream.WriteTo(targetStream.InternalStream);
                    //write single space
                    targetStream.InternalStream.WriteByte(32);
                }

                targetStream.InternalStream = StreamFilters.FlateEncode(targetStream.InternalStream);
                targetStream[PdfNames.Filter] = PdfNames.FlateDecode;
            }
            else if (contents.Length == 1)
            {
                // A single stream keeps its raw, still-encoded bytes together with its Filter, so
                // the form decodes them just as the page did and no re-encoding is needed.
                targetStream.InternalStream = (contents[0] as PdfCosStream).InternalStream;
                targetStream[PdfNames.Filter] = (contents[0] as PdfCosStream)[PdfNames.Filter];
            }

            PdfCosDictionary pageResource = pageDictionary[PdfNames.Resources] as PdfCosDictionary;

            if (pageResource != null)
            {
                targetStream[PdfNames.Resources] = pageResource;
            }

            // These numbers replace the BBox array set at 932 with a new array built at 1016.
            double cropBoxLLX = cropBox.GetElementAsNumber(0);
            double cropBoxLLY = cropBox.GetElementAsNumber(1);
            double cropBoxURX = cropBox.GetElementAsNumber(2);
            double cropBoxURY = cropBox.GetElementAsNumber(3);

            double[] bBox = new double[4];

            bBox[0] = cropBoxLLX;
            bBox[1] = cropBoxLLY;
            bBox[2] = cropBoxURX;
            bBox[3] = cropBoxURY;

            double[] matrix = null;

            // Any rotation other than 0, 90, 180, 270 or -90 leaves the matrix null and writes no
            // size keys, so Width and Height then report 0.
            int rotation = pageDictionary.GetKeyValueAsInteger("/Rotate", 0);

            switch (rotation)
            {
                case 0:

                    targetStream["/CYLADOR:SourceWidth"] = new PdfCosNumber(System.Math.Abs(cropBoxURX - cropBoxLLX));
                    targetStream["/CYLADOR:SourceHeight"] = new PdfCosNumber(System.Math.Abs(cropBoxURY - cropBoxLLY));

                    // Example: crop box [10 20 610 820] moves (10,20) to the origin, giving width
                    // 600 and height 800.
                    matrix = new double[6] { 1, 0, 0, 1, -cropBoxLLX, -cropBoxLLY };
                    break;
                case 90:

                    targetStream["/CYLADOR:SourceWidth"] = new PdfCosNumber(System.Math.Abs(cropBoxURY - cropBoxLLY));
                    targetStream["/CYLADOR:SourceHeight"] = new PdfCosNumber(System.Math.Abs(cropBoxURX - cropBoxLLX));

                    // Maps (x,y) to (y-LLY, URX-x); with [10 20 610 820], (610,20) goes to (0,0)
                    // and (10,820) to (800,600), so width and height swap.
                    matrix = new double[6] { 0, -1, 1, 0, -cropBoxLLY, cropBoxURX };
                    break;
                case 180:

                    targetStream["/CYLADOR:SourceWidth"] = new PdfCosNumber(System.Math.Abs(cropBoxURX - cropBoxLLX));
                    targetStream["/CYLADOR:SourceHeight"] = new PdfCosNumber(System.Math.Abs(cropBoxURY - cropBoxLLY));

                    // Maps (x,y) to (URX-x, URY-y), which sends the upper-right corner to the
                    // origin.
                    matrix = new double[6] { -1, 0, 0, -1, cropBoxURX, cropBoxURY };
                    break;
                case -90:
                case 270:

                    targetStream["/CYLADOR:SourceWidth"] = new PdfCosNumber(System.Math.Abs(cropBoxURY - cropBoxLLY));
                    targetStream["/CYLADOR:SourceHeight"] = new PdfCosNumber(System.Math.Abs(cropBoxURX - cropBoxLLX));

                    // Maps (x,y) to (URY-y, x-LLX), which sends (LLX,URY) to the origin; -90 is
                    // treated as the same turn as 270.
                    matrix = new double[6] { 0, 1, -1, 0, cropBoxURY, -cropBoxLLX };
                    break;
            }

            targetStream[PdfNames.BBox] = new PdfCosArray(bBox);
            targetStream[PdfNames.Matrix] = new PdfCosArray(matrix);
        }

        /// <summary>
        /// Gets the associated the width of the page associated with this PdfPageContent object.
        /// </summary>
        public override double Width
        {
            get
            {
                // Reads the size written in the rotation switch, which is already swapped for 90
                // and 270, and falls back to 0 when the key is absent.
                return contentStreamContainer.GetKeyValueAsNumber("/CYLADOR:SourceWidth", 0);
            }
        }

        /// <summary>
        /// Gets the height of the page associated with this PdfPageContent object.
        /// </summary>
        public override double Height
        {
            get
            {
                return contentStreamContainer.GetKeyValueAsNumber("/CYLADOR:SourceHeight", 0);
            }
        }
    }
}
