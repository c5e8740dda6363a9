using System;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Core
{
    /// <summary>
    /// Represents page information and attributes.
    /// </summary>
    ///

    public class PdfPageInfo
    {
        /// <summary>
        /// Gets rectangle that defines the boundaries of the physical medium on which the page is intended to be displayed or printed.
        /// </summary>
        ///
        public PdfStandardRectangle MediaBox
        {
            get
            {
                return this.mediabox;
            }
        } private PdfStandardRectangle mediabox;

        /// <summary>
        /// Gets the rectangle that defines the visible region of default user space of the page.
        /// </summary>
        ///
        public PdfStandardRectangle CropBox
        {
            get
            {
                return this.cropbox;
            }
        } private PdfStandardRectangle cropbox;

        /// <summary>
        /// Gets the rectangle that defines the extent of the page's meaningful content.
        /// </summary>
        ///
        public PdfStandardRectangle ArtBox
        {
            get
            {
                return this.artbox;
            }
        } private PdfStandardRectangle artbox;

        /// <summary>
        /// Gets the rectangle that defines the intended dimensions of the finished page after trimming.
        /// </summary>
        ///
        public PdfStandardRectangle TrimBox
        {
            get
            {
                return this.trimbox;
            }
        } private PdfStandardRectangle trimbox;

        /// <summary>
        /// Gets the rectangle that defines the intended dimensions of the finished page.
        /// </summary>
        ///
        public PdfStandardRectangle BleedBox
        {
            get
            {
                return this.blendbox;
            }
        } private PdfStandardRectangle blendbox;

        /// <summary>
        /// Each box is set only when its entry resolves to an array. A missing entry or one of
        /// another type leaves that property null.
        /// </summary>
        internal PdfPageInfo(PdfCosDictionary pageDictionary)
        {
            PdfCosArray mediaBoxArray = PageHelper.GetInherited(pageDictionary, PdfNames.MediaBox) as PdfCosArray;

            if (mediaBoxArray != null)
            {
                mediabox = new PdfStandardRectangle(mediaBoxArray);
            }

            PdfCosArray cropBoxArray = PageHelper.GetInherited(pageDictionary, PdfNames.CropBox) as PdfCosArray;

            if (cropBoxArray != null)
            {
                cropbox = new PdfStandardRectangle(cropBoxArray);
            }

            PdfCosArray artBoxArray = PageHelper.GetInherited(pageDictionary, PdfNames.ArtBox) as PdfCosArray;

            if (artBoxArray != null)
            {
                artbox = new PdfStandardRectangle(artBoxArray);
            }

            PdfCosArray trimBoxArray = PageHelper.GetInherited(pageDictionary, PdfNames.TrimBox) as PdfCosArray;

            if (trimBoxArray != null)
            {
                trimbox = new PdfStandardRectangle(trimBoxArray);
            }

            PdfCosArray blendBoxArray = PageHelper.GetInherited(pageDictionary, PdfNames.BleedBox) as PdfCosArray;

            if (blendBoxArray != null)
            {
                blendbox = new PdfStandardRectangle(blendBoxArray);
            }

            // A fractional Rotate is truncated, so 90.7 becomes 90. It is written to the field
            // directly, so the Rotation setter's range normalisation is not applied here.
            PdfCosNumber rotate = PageHelper.GetInherited(pageDictionary, PdfNames.Rotate) as PdfCosNumber;

            if (rotate != null)
            {
                rotation = (int) rotate.Value;
            }
        }

        /// <summary>
        /// Gets the page width.
        /// </summary>
        ///
        public double Width
        {
            get
            {
                // The absolute value makes -90 and 90 behave the same. Any rotation other than 0
                // or 180 swaps the box sides.
                int absRotation = Math.Abs(this.Rotation);

                // CropBox takes precedence as the displayed area, and MediaBox is used only when
                // no CropBox was read.
                PdfStandardRectangle pageBox = this.CropBox;

                if(pageBox == null)
                {
                    pageBox = this.MediaBox;
                }

                switch (absRotation)
                {
                    case 0:
                    case 180:
                        return pageBox.Width;
                    // With a rotation of 90 on a 612 x 792 box, the width reported is the box
                    // height, 792.
                    default:
                        return pageBox.Height;
                }
            }
        }

        /// <summary>
        /// Gets the page height.
        /// </summary>
        ///
        public double Height
        {
            get
            {
                int absRotation = Math.Abs(this.Rotation);

                PdfStandardRectangle pageBox = this.CropBox;

                if (pageBox == null)
                {
                    pageBox = this.MediaBox;
                }

                // The cases mirror Width, so for a rotated page Width and Height together always
                // give the box sides swapped.
                switch (absRotation)
                {
                    case 0:
                    case 180:
                        return pageBox.Height;
                    default:
                        return pageBox.Width;
                }
            }
        }


        /// <summary>
        /// Gets the value indicating how many degrees page is rotated clockwise relative to its natural dimentions.
        /// </summary>
        ///
        public int Rotation
        {
            get
            {
                return this.rotation;
            }
            internal set
            {
                // The setter keeps the value in the range 0 to 359: -90 becomes 270 and 450
                // becomes 90.
                this.rotation = value;

                while (this.rotation < 0)
                {
                    this.rotation += 360;
                }

                while (this.rotation >= 360)
                {
                    this.rotation -= 360;
                }
            }
        } private int rotation;
    }
}
