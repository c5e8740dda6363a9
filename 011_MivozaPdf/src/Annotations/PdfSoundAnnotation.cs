/*
 * Wraps a PDF sound annotation dictionary and keeps a separate reference to its /Sound stream, so
 * the sampling, channel, encoding and payload properties read and write that stream rather than
 * the annotation dictionary. Both constructors make sure the stream exists and carries /Type
 * /Sound, so the sound properties can use it without a null check. The colour setters and template
 * icon names call CreateAppearance. NormalAppearance lets a caller replace the appearance and
 * resizes /Rect to match it. Colours are stored as arrays of components in the 0–1 range and
 * decoded by array length.
 */
namespace Mivoza.Pdf.Annotations
{
    using System;
    using System.IO;
    using Mivoza.Pdf;
    using Mivoza.Pdf.Core;
    using Mivoza.Pdf.Core.Cos;
    using Mivoza.Pdf.Graphics;
    using Mivoza.Pdf.Pcl;
    
    public class PdfSoundAnnotation : PdfMarkupAnnotation
    {
        /// <summary>
        /// This is the same object stored under the /Sound entry of CosDict, so edits made through
        /// this field change what is written for that entry.
        /// </summary>
        private PdfCosStream soundStream;

        /// <summary>
        /// Builds a new annotation with the Note icon, a 20 by 20 rectangle at the origin, black
        /// colour and an empty sound stream. It then flags the annotation to print without zooming
        /// or rotating, and builds the appearance only once every entry is in place.
        /// </summary>
        public PdfSoundAnnotation()
        {
            this.CosDict[PdfNames.Subtype] = PdfNames.Sound;
            this.CosDict[PdfNames.Name] = PdfNames.Note;
            this.CosDict[PdfNames.Rect] = new PdfCosArray(new double[] { 0, 0, 20, 20 });
            this.CosDict[PdfNames.C] = new PdfCosArray(new double[] { 0, 0, 0 });

            this.soundStream = new PdfCosStream();
            this.CosDict[PdfNames.Sound] = this.soundStream;
            this.soundStream[PdfNames.Type] = PdfNames.Sound;
            
            this.annotationType = PdfAnnotationType.Sound;

            this.NoZoom = true;
            this.NoRotate = true;
            this.Print = true;

            this.CreateAppearance();
        }

        /// <summary>
        /// Wraps a dictionary read from a file. If /Sound is missing or is not a stream, an empty
        /// stream is attached so the sound properties always have a target. /Type is forced to
        /// /Sound in either case.
        /// </summary>
        internal PdfSoundAnnotation(PdfCosDictionary dictionary)
            : base(dictionary)
        {
            this.annotationType = PdfAnnotationType.Sound;

            this.soundStream = this.CosDict[PdfNames.Sound] as PdfCosStream;

            if (this.soundStream == null)
            {
                this.soundStream = new PdfCosStream();
                this.CosDict[PdfNames.Sound] = this.soundStream;
            }

            this.soundStream[PdfNames.Type] = PdfNames.Sound;
        }

        public string IconName
        {
            get
            {
                // The stored name keeps its leading slash, which Substring(1) strips. When /Name
                // is absent, the fallback "/" yields an empty string.
                string ret = this.CosDict.GetKeyValueAsString("/Name", "/").Substring(1);
                return PdfSyntax.UnescapeName(ret);
            }
            set
            {
                // Null or empty names throw. An unchanged name is ignored, so the appearance is
                // not rebuilt for nothing.
                if(value == null || value == string.Empty)
                {
                    throw new ArgumentNullException("Name");
                }

                if (value != this.IconName)
                {
                    // Template names are stored as given and regenerate the appearance. Any other
                    // name is escaped for PDF name syntax and leaves the existing appearance as it
                    // is.
                    if (PdfTextAnnotationName.ShowTemplate(value) == true)
                    {
                        this.CosDict[PdfNames.Name] = new PdfCosName("/" + value);
                        this.CreateAppearance();
                        return;
                    }

                    this.CosDict[PdfNames.Name] = new PdfCosName("/" + PdfSyntax.EscapeName(value));
                }
            }
        }       

        public PdfColor InteriorColor
        {
            get
            {
                PdfColor ret = null;

                // Reads /C, and the array length picks the colour space: 1 is gray, 3 is RGB and 4
                // is CMYK. Any other length, or a missing array, gives null.
                PdfCosArray cArray = this.CosDict[PdfNames.C] as PdfCosArray;

                if (cArray != null)
                {
                    double[] values = cArray.ReadArrayData();

                    switch (values.Length)
                    {
                        case 1:
                            ret = new PdfGrayColor(values[0]);
                            break;
                        case 3:
                            // RGB components are scaled from the 0–1 range to bytes with rounding.
                            // For example, 0.5 gives 128, and 1.0 gives 255.5, which is truncated
                            // to 255.
                            ret = new PdfRgbColor(
                                (byte)((255 * values[0]) + 0.5),
                                (byte)((255 * values[1]) + 0.5),
                                (byte)((255 * values[2]) + 0.5));
                            break;
                        case 4:
                            ret = new PdfCmykColor(values[0], values[1], values[2], values[3]);
                            break;
                    }
                }

                return ret;
            }
            set
            {
                if (value != null)
                {
                    if (value.ColorSpace.Type != PdfColorSpaceType.Gray && value.ColorSpace.Type != PdfColorSpaceType.Rgb && value.ColorSpace.Type != PdfColorSpaceType.Cmyk)
                    {
                        throw new ArgumentOutOfRangeException("InteriorColor", "InteriorColor must be Gray, RGB or CMYK.");
                    }

                    double[] data = value.Components;

                    this.CosDict[PdfNames.C] = new PdfCosArray(data);
                }
                else
                {
                    // Assigning null removes /C. The appearance is rebuilt in both branches.
                    this.CosDict[PdfNames.C] = null;
                }

                this.CreateAppearance();
            }
        }       

        public PdfColor OutlineColor
        {
            get
            {
                // Unlike InteriorColor, this never returns null. Black RGB is the default when
                // /XFPDF:OC is absent or its length is not 1, 3 or 4.
                PdfColor ret = new PdfRgbColor(0, 0, 0);

                PdfCosArray ocArray = this.CosDict["/XFPDF:OC"] as PdfCosArray;

                if (ocArray != null)
                {
                    double[] values = ocArray.ReadArrayData();

                    switch (values.Length)
                    {
                        case 1:
                            ret = new PdfGrayColor(values[0]);
                            break;
                        case 3:
                            ret = new PdfRgbColor(
                                (byte)((255 * values[0]) + 0.5),
                                (byte)((255 * values[1]) + 0.5),
                                (byte)((255 * values[2]) + 0.5));
                            break;
                        case 4:
                            ret = new PdfCmykColor(values[0], values[1], values[2], values[3]);
                            break;
                    }
                }

                return ret;
            }
            set
            {
                // Null is rejected, so the outline colour can be replaced but never removed.
                if(value == null)
                {
                    throw new ArgumentNullException("OutlineColor");
                }

                if (value.ColorSpace.Type != PdfColorSpaceType.Gray && value.ColorSpace.Type != PdfColorSpaceType.Rgb && value.ColorSpace.Type != PdfColorSpaceType.Cmyk)
                {
                    throw new ArgumentOutOfRangeException("OutlineColor", "OutlineColor must be Gray, RGB or CMYK.");
                }

                double[] data = value.Components;

                this.CosDict["/XFPDF:OC"] = new PdfCosArray(data);
                this.CreateAppearance();
            }
        }
        
        public override PdfAnnotationAppearance NormalAppearance
        {
            get
            {
                return this.appearance;
            }
            set
            {
                // This is a reference comparison, so assigning the same appearance object again
                // does nothing.
                if ((object)this.appearance != (object)value)
                {
                    this.appearance = value;

                    if (this.appearance != null)
                    {
                        // A new /AP dictionary holding only /N replaces any earlier one.
                        // isStandardAppearance is cleared to mark the appearance as supplied by
                        // the caller.
                        PdfCosDictionary appearanceDictionary = new PdfCosDictionary();
                        appearanceDictionary[PdfNames.N] = this.appearance.ContentStreamContainer;
                        this.CosDict[PdfNames.AP] = appearanceDictionary;
                        this.isStandardAppearance = false;

                        PdfVisualRectangle visualRectangle = this.VisualRectangle;

                        // The visual rectangle is resized to the appearance's width and height.
                        // /Rect is rewritten only when the annotation is on a page, because
                        // converting visual coordinates to page coordinates needs that page.
                        if (visualRectangle != null)
                        {
                            visualRectangle.Width = this.appearance.Width;
                            visualRectangle.Height = this.appearance.Height;

                            if (this.page != null)
                            {
                                PdfStandardRectangle standardRectangle = PageHelper.VisualToPage(visualRectangle, this.page);
                                this.CosDict[PdfNames.Rect] = standardRectangle.CosArray;
                            }
                        }
                    }
                    else
                    {
                        // Null removes /AP altogether, and /Rect keeps its current size.
                        this.CosDict[PdfNames.AP] = null;
                    }
                }
            }
        }
        
        public double SamplingRate
        {
            get
            {
                // A missing /R reads as 0. The setter allows zero but rejects negative rates.
                return this.soundStream.GetKeyValueAsNumber("/R", 0);
            }
            set
            {
                if (value < 0)
                {
                    throw new ArgumentOutOfRangeException("SamplingRate", "SamplingRate cannot be less than zero.");
                }

                this.soundStream[PdfNames.R] = new PdfCosNumber(value);
            }
        }

        public int SoundChannels
        {
            get
            {
                // A missing /C in the sound stream reads as 0, even though the setter only accepts
                // values of 1 or more.
                return this.soundStream.GetKeyValueAsInteger("/C", 0);
            }
            set
            {
                if (value < 1)
                {
                    throw new ArgumentOutOfRangeException("SoundChannels", "SoundChannels cannot be less than 1.");
                }

                this.soundStream[PdfNames.C] = new PdfCosNumber(value);
            }
        }

        public int BitsPerSample
        {
            get
            {
                // Same rule as SoundChannels: an absent /B reads as 0, while the setter requires
                // at least 1.
                return this.soundStream.GetKeyValueAsInteger("/B", 0);
            }
            set
            {
                if (value < 1)
                {
                    throw new ArgumentOutOfRangeException("BitsPerSample", "BitsPerSample cannot be less than 1.");
                }

                this.soundStream[PdfNames.B] = new PdfCosNumber(value);
            }
        }

        public PdfSoundAnnotationDataEncoding SoundEncoding
        {
            get
            {
                PdfSoundAnnotationDataEncoding soundEncoding = PdfSoundAnnotationDataEncoding.Raw;

                // The stored value is a PDF name that includes its slash. A missing /E (empty
                // fallback) or an unrecognised name reads as Raw. Matching is case-sensitive, so
                // only "/muLaw" with a lower-case m maps to MuLaw.
                string soundEncodingString = this.soundStream.GetKeyValueAsString("/E", string.Empty);
                
                switch (soundEncodingString)
                {
                    case "/Raw":
                        soundEncoding = PdfSoundAnnotationDataEncoding.Raw;
                        break;
                    case "/Signed":
                        soundEncoding = PdfSoundAnnotationDataEncoding.Signed;
                        break;
                    case "/muLaw":
                        soundEncoding = PdfSoundAnnotationDataEncoding.MuLaw;
                        break;
                    case "/ALaw":
                        soundEncoding = PdfSoundAnnotationDataEncoding.ALaw;
                        break;
                }

                return soundEncoding;
            }
            set
            {
                // Raw, and any value not listed below, is written as /Raw, so /E is always present
                // after a set.
                string soundEncodingString = "/Raw";

                switch (value)
                {
                    case PdfSoundAnnotationDataEncoding.ALaw:
                        soundEncodingString = "/ALaw";
                        break;
                    case PdfSoundAnnotationDataEncoding.Signed:
                        soundEncodingString = "/Signed";
                        break;
                    case PdfSoundAnnotationDataEncoding.MuLaw:
                        soundEncodingString = "/muLaw";
                        break;
                }

                this.soundStream[PdfNames.E] = new PdfCosName(soundEncodingString);
            }
        }

        public byte[] SoundPayload
        {
            get
            {
                // Returns the bytes after the stream's filters are decoded, so data set through
                // the setter comes back uncompressed.
                return (this.soundStream.DecodedStream as PdfBlockStream).ToArray();
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("SoundPayload", "SoundPayload cannot be null.");
                }

                // The payload is Flate-compressed into the stream and /Filter is set to
                // FlateDecode so readers decompress it. The temporary MemoryStream is disposed
                // afterwards.
                MemoryStream soundPayload = new MemoryStream(value);
                
                this.soundStream.InternalStream = StreamFilters.FlateEncode(soundPayload);
                this.soundStream[PdfNames.Filter] = PdfNames.FlateDecode;
                soundPayload.Dispose();
                soundPayload = null;
            }
        }
    }
}
