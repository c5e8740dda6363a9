namespace Mivoza.Pdf.Graphics
{
    using System;
    using System.IO;
    using Mivoza.Pdf.Core;
    using Mivoza.Pdf.Core.Cos;
    using Mivoza.Pdf.Imaging.Tiff;
    using Mivoza.Pdf.Pcl;

    /// <summary>
    /// Represents PCL XL TIFF image.
    /// </summary>
    public class PdfXLTiffImage : PdfImage
    {
        private TiffFileReader decoder;
        private int frameCount;

        /// <summary>
        /// Constructs image from given stream of TIFF image selecting the first frame.
        /// </summary>
        /// <param name="stream">The input stream.</param>
        public PdfXLTiffImage(Stream stream)
			: this(stream, 0)
        {
        }

        /// <summary>
        /// Constructs image from given stream of TIFF image selecting the first frame.
        /// </summary>
        /// <param name="stream">The input stream.</param>
        /// <param name="disposeStream">Indicates that the stream shoud be disposed upon return.</param>
        public PdfXLTiffImage(Stream stream, bool disposeStream)
			: this(stream, 0, disposeStream)
        {
        }

        /// <summary>
        /// Constructs image from given stream of TIFF image.
        /// </summary>
        /// <param name="stream">The input stream.</param>
        /// <param name="frameIndex">The index of the frame to select.</param>
        public PdfXLTiffImage(Stream stream, int frameIndex)
			: this(stream, frameIndex, false)
        {
        }

        /// <summary>
        /// Constructs image from given stream of TIFF image.
        /// </summary>
        /// <param name="stream">The input stream.</param>
        /// <param name="frameIndex">The index of the frame to select.</param>
        /// <param name="disposeStream">Indicates that the stream shoud be disposed upon return.</param>
        public PdfXLTiffImage(Stream stream, int frameIndex, bool disposeStream)
			: base()
        {
            this.LoadImage(stream, frameIndex, disposeStream);
        }

        private void LoadImage(Stream stream, int frameIndex, bool disposeStream)
        {
            this.decoder = new TiffFileReader();
            // This fills the frame list used below; the frame count is taken after the frames are
            // read.
            this.decoder.Read(stream, 0, false, true);
            this.frameCount = this.decoder.Frames.Count;
            this.SelectFrame(frameIndex, disposeStream);
        }

        /// <summary>
        /// Gets number of frames (images) in this TIFF image.
        /// </summary>
        public int FrameCount
        {
            get { return this.frameCount; }
        }

        /// <summary>
        /// Gets width of the image in pixels.
        /// </summary>
        public override int Width
        {
            get
            {
                return this.ImageObject.GetKeyValueAsInteger("/Width", 0);
            }
            set
            {
                if (value <= 0)
                    throw new ArgumentOutOfRangeException("Width", "Width cannot be less than or equal to zero.");
                this.ImageObject[PdfNames.Width] = new PdfCosNumber((double)value);
            }
        }

        /// <summary>
        /// Gets height of the image in pixels.
        /// </summary>
        public override int Height
        {
            get
            {
                return this.ImageObject.GetKeyValueAsInteger("/Height", 0);
            }
            set
            {
                if (value <= 0)
                    throw new ArgumentOutOfRangeException("Height", "Height cannot be less than or equal to zero.");
                this.ImageObject[PdfNames.Height] = new PdfCosNumber((double)value);
            }
        }

        private void SelectFrame(int frameIndex, bool sourceStreamIsMine)
        {
            // Out-of-range indexes are clamped rather than rejected: 5 on a three-frame file
            // selects frame 2, and -1 selects frame 0.
            if (frameIndex > this.decoder.Frames.Count - 1)
                frameIndex = this.decoder.Frames.Count - 1;
            // This check runs after the upper clamp, so an empty frame list gives -1 then 0, and
            // the lookup below would then fail.
            if (frameIndex < 0)
                frameIndex = 0;

            TiffFrameDecoder frame = this.decoder.Frames[frameIndex];
            if (frame.Fields.ContainsKey(TiffFieldTag.logToken))
            {
                TiffField compressionTag = frame.Fields[TiffFieldTag.logToken];
                TiffCompression compression = (TiffCompression)(int)compressionTag.Value;
                // These three compression modes are refused before any stream is built from the
                // frame.
                if (compression == TiffCompression.logToken || compression == TiffCompression.keywordsCount || compression == TiffCompression.activeQuery)
                    throw new TiffDecodeException("Unsupported compression mode in TIFF image.");
            }
            
            int width = frame.ImageWidth;
            int height = frame.ImageLength;
            // A zero product catches a missing width or height. Very large sizes could overflow
            // the int product.
            if (width * height == 0)
                throw new TiffDecodeException("Invalid TIFF image, width or height is zero.");
            this.ImageObject = frame.CreateImage(sourceStreamIsMine);
            // The field is set directly, not through the property, so the ColorSpace entry the
            // frame wrote into its stream is kept as it is.
            this.colorSpace = PdfColorSpace.CreateFromCosColorSpace(this.ImageObject[PdfNames.ColorSpace]);
        }
    }
}
