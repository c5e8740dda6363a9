/*
 * Wraps a rich media instance dictionary, exposing its /Subtype as a PdfRichMediaType, its /Params
 * as PdfRichMediaParameters and its /Asset as a PdfRichMediaAsset. The Parameters and Asset
 * setters keep each wrapper field and its dictionary entry in step. When loading, the /Asset
 * dictionary is matched by reference against the asset collection passed in. An instance therefore
 * resolves to the collection's own asset object whenever both point at the same dictionary object.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Annotations
{
    public class PdfRichMediaInstance
    {
        private PdfCosDictionary _dictionary;
        private PdfRichMediaParameters _parameters;
        private PdfRichMediaAsset _asset;

        public PdfRichMediaInstance()
        {
            _dictionary = new PdfCosDictionaryContainer();
            _dictionary[PdfNames.Type] = PdfNames.RichMediaInstance;
            _dictionary[PdfNames.Subtype] = PdfNames.Flash;

            // Goes through the setter so the default parameters are written under /Params; a new
            // instance has no asset.
            Parameters = new PdfRichMediaParameters();
        }

        internal PdfRichMediaInstance(PdfCosDictionary dictionary, PdfRichMediaAssetCollection assets)
        {
            _dictionary = dictionary;

            PdfCosDictionary parametersDictionary = _dictionary[PdfNames.Params] as PdfCosDictionary;

            // Without a /Params dictionary the field stays null, because no default parameters are
            // created on load.
            if (parametersDictionary != null)
            {
                _parameters = new PdfRichMediaParameters(parametersDictionary);
            }

            PdfCosDictionary assetDictionary = _dictionary[PdfNames.Asset] as PdfCosDictionary;

            for (int i = 0; i < assets.Count; i++)
            {
                // The casts to object force a reference comparison, so a different dictionary with
                // equal content does not match. The loop does not stop at a hit, so the last match
                // wins.
                if ((object)assets[i].DisableActivator.DisconnectDockingPane == (object)assetDictionary)
                {
                    _asset = assets[i];
                }
            }

            // An /Asset dictionary with no match gets a standalone wrapper named "RichMediaAsset",
            // which is not added to the collection.
            if (_asset == null && assetDictionary != null)
            {
                _asset = new PdfRichMediaAsset("RichMediaAsset", assetDictionary);
            }
        }

        internal PdfCosDictionary CosDictionary
        {
            get
            {
                return _dictionary;
            }
            // Swaps the dictionary only; the cached parameters and asset are left as they were.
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

                // Compares names with their leading slash; a missing entry, a non-name or any
                // other name gives Unknown.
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
                // Unknown sets Subtype to null, and enum values outside the four cases below leave
                // it unchanged.
                if (value == PdfRichMediaType.Unknown)
                {
                    _dictionary[PdfNames.Subtype] = null;
                    return;
                }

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

        public PdfRichMediaParameters Parameters
        {
            get
            {
                return _parameters;
            }
            set
            {
                _parameters = value;
                // A null value sets /Params to null.
                if (_parameters != null)
                {
                    _dictionary[PdfNames.Params] = _parameters.CosDictionary;
                }
                else
                {
                    _dictionary[PdfNames.Params] = null;
                }
            }
        }

        public PdfRichMediaAsset Asset
        {
            get
            {
                return _asset;
            }
            set
            {
                _asset = value;
                if (_asset != null)
                {
                    // Stores the same member that PdfRichMediaAssetCollection puts in its names
                    // array, which is what the loading constructor compares against.
                    _dictionary[PdfNames.Asset] = _asset.DisableActivator.DisconnectDockingPane;
                }
                else
                {
                    _dictionary[PdfNames.Asset] = null;
                }
            }
        }
    }
}
