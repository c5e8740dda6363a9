/*
 * Turns one frame of a TIFF file into an image XObject. The constructor parses the whole stream
 * with a TIFF reader and then selects a frame through ActiveFrame. That setter clamps the index,
 * checks the frame's compression and size, and builds the image dictionary and color space from
 * the frame. Selecting another frame later rebuilds ImageObject from the same parsed reader.
 */
using System;
using System.IO;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Imaging.Tiff;

namespace Mivoza.Pdf.Graphics
{
    public class PdfTiffImage : PdfImage
    {
        public PdfTiffImage(Stream stream) : this(stream, 0) { }

        public PdfTiffImage(Stream stream, int frameIndex)
        {
            this.Initialize(stream, frameIndex);
        }

        /// <summary>
        /// Kept after construction so that ActiveFrame can switch frames without reading the stream
        /// again.
        /// </summary>
        private Pcl.TiffFileReader tiffReader;
        private int frameCount;
        private int activeFrame;

        private void Initialize(Stream stream, int frameIndex)
        {
            this.tiffReader = new Pcl.TiffFileReader();
            this.tiffReader.Read(stream);

            this.frameCount = this.tiffReader.Frames.Count;
            // -1 never matches a requested frame, so the assignment below always passes the
            // setter's change check and loads a frame, including frame 0.
            this.activeFrame = -1;
            this.ActiveFrame = frameIndex;
        }

        public int FrameCount
        {
            get
            {
                return this.frameCount;
            }
        }

        public int ActiveFrame
        {
            get
            {
                return this.activeFrame;
            }
            set
            {
                // Setting the frame that is already active does nothing. Any other value is first
                // clamped into range, so with 5 frames a request of 9 selects 4 and a request of
                // -3 selects 0.
                if (value != this.activeFrame)
                {
                    this.activeFrame = value;
                    if (this.activeFrame > this.tiffReader.Frames.Count - 1)
                    {
                        this.activeFrame = this.tiffReader.Frames.Count - 1;
                    }
                    if (this.activeFrame < 0)
                    {
                        this.activeFrame = 0;
                    }
                    Pcl.TiffFrameDecoder imageDirectoryEntry = this.tiffReader.Frames[this.activeFrame];
                    // A frame carrying a logToken field whose value is one of the three
                    // compression values listed below is rejected with TiffDecodeException. A
                    // frame without that field passes this check.
                    if (imageDirectoryEntry.Fields.ContainsKey(Pcl.TiffFieldTag.logToken))
                    {
                        Pcl.TiffField entry = imageDirectoryEntry.Fields[Pcl.TiffFieldTag.logToken];
                        Pcl.TiffCompression compression = (Pcl.TiffCompression)entry.Value;
                        if (compression == Pcl.TiffCompression.logToken || compression == Pcl.TiffCompression.keywordsCount || compression == Pcl.TiffCompression.activeQuery)
                        {
                            throw new TiffDecodeException("Unsupported compression mode in TIFF image.");
                        }
                    }
                    int width = imageDirectoryEntry.ImageWidth;
                    int height = imageDirectoryEntry.ImageLength;
                    // The product is zero when either dimension is zero, so one test covers both.
                    if (width * height == 0)
                    {
                        throw new TiffDecodeException("Invalid TIFF image, width or height is zero.");
                    }
                    // The new image object replaces the previous one, and the color space is
                    // re-derived from its /ColorSpace entry so the two stay in step.
                    this.ImageObject = imageDirectoryEntry.CreateImage(false);
                    this.colorSpace = PdfColorSpace.CreateFromCosColorSpace(this.ImageObject[PdfNames.ColorSpace]);
                }
            }
        }

        public override int Width
        {
            get
            {
                // Reads /Width from the current frame's image dictionary, returning 0 if it is
                // absent. Setting it changes only the dictionary entry, not the parsed TIFF data.
                return (int)this.ImageObject.GetKeyValueAsInteger("/Width", 0);
            }
            set
            {
                if (value <= 0)
                {
                    throw new ArgumentOutOfRangeException("Width", "Width cannot be less than or equal to zero.");
                }
                this.ImageObject[PdfNames.Width] = new PdfCosNumber(value);
            }
        }

        public override int Height
        {
            get
            {
                return (int)this.ImageObject.GetKeyValueAsInteger("/Height", 0);
            }
            set
            {
                if (value <= 0)
                {
                    throw new ArgumentOutOfRangeException("Height", "Height cannot be less than or equal to zero.");
                }
                this.ImageObject[PdfNames.Height] = new PdfCosNumber(value);
            }
        }
    }
}
