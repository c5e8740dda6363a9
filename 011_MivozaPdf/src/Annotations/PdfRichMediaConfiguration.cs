/*
 * Wraps a rich media configuration dictionary, exposing its /Subtype as a PdfRichMediaType. It
 * pairs the dictionary with a PdfRichMediaInstanceCollection that is given this configuration and
 * an asset collection. A new configuration is typed as Flash and gets a fresh, empty asset
 * collection of its own. A loaded one uses the asset collection its caller supplies.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Annotations
{
    public class PdfRichMediaConfiguration
    {
        private PdfCosDictionary _dictionary;
        private PdfRichMediaInstanceCollection _instances;

        public PdfRichMediaConfiguration()
        {
            _dictionary = new PdfCosDictionaryContainer();
            _dictionary[PdfNames.Type] = PdfNames.RichMediaConfiguration;
            _dictionary[PdfNames.Subtype] = PdfNames.Flash;
            // This asset collection belongs to no content dictionary; it exists only for the
            // instance collection.
            _instances = new PdfRichMediaInstanceCollection(this, new PdfRichMediaAssetCollection());
        }

        internal PdfRichMediaConfiguration(PdfCosDictionary dictionary, PdfRichMediaAssetCollection assets)
        {
            _dictionary = dictionary;
            _instances = new PdfRichMediaInstanceCollection(this, assets);
        }

        internal PdfCosDictionary CosDictionary
        {
            get
            {
                return _dictionary;
            }
            // Replaces only the backing dictionary; the instance collection built by the
            // constructor stays as it was.
            set
            {
                _dictionary = value;
            }
        }

        public PdfRichMediaType MediaType
        {
            get
            {
                PdfRichMediaType mediaType = PdfRichMediaType.Unknown;

                // Names are compared with their leading slash. A missing Subtype, a value that is
                // not a name, or any other name yields Unknown, while /3D, for example, gives
                // ThreeD.
                PdfCosName subtype = _dictionary[PdfNames.Subtype] as PdfCosName;
                if (subtype != null)
                {
                    switch (subtype.Value)
                    {
                        case "/Flash":
                            mediaType = PdfRichMediaType.Flash;
                            break;
                        case "/Sound":
                            mediaType = PdfRichMediaType.Sound;
                            break;
                        case "/Video":
                            mediaType = PdfRichMediaType.Video;
                            break;
                        case "/3D":
                            mediaType = PdfRichMediaType.ThreeD;
                            break;
                    }
                }
                return mediaType;
            }
            set
            {
                // Unknown sets the Subtype entry to null instead of writing a name.
                if (value == PdfRichMediaType.Unknown)
                {
                    _dictionary[PdfNames.Subtype] = null;
                    return;
                }

                // An enum value outside these four cases leaves Subtype unchanged.
                switch (value)
                {
                    case PdfRichMediaType.Flash:
                        _dictionary[PdfNames.Subtype] = PdfNames.Flash;
                        break;
                    case PdfRichMediaType.Sound:
                        _dictionary[PdfNames.Subtype] = PdfNames.Sound;
                        break;
                    case PdfRichMediaType.Video:
                        _dictionary[PdfNames.Subtype] = PdfNames.Video;
                        break;
                    case PdfRichMediaType.ThreeD:
                        _dictionary[PdfNames.Subtype] = PdfNames._3D;
                        break;
                }
            }
        }

        public PdfRichMediaInstanceCollection Instances
        {
            get
            {
                return _instances;
            }
        }
    }
}
