/*
 * Wraps a rich media content dictionary and exposes its /Assets entry as a
 * PdfRichMediaAssetCollection. Its configurations are a PdfRichMediaConfigurationCollection built
 * from this content and that same asset collection. Both constructors set up _assets before
 * building the configurations, which read it.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Annotations
{
    public class PdfRichMediaContent
    {
        private PdfCosDictionary _dictionary;
        private PdfRichMediaConfigurationCollection _configurations;
        private PdfRichMediaAssetCollection _assets;

        public PdfRichMediaContent()
        {
            _dictionary = new PdfCosDictionaryContainer();
            _dictionary[PdfNames.Type] = PdfNames.RichMediaContent;
            // Uses the setter rather than the field, so the new collection's dictionary is stored
            // under /Assets.
            Assets = new PdfRichMediaAssetCollection();
            _configurations = new PdfRichMediaConfigurationCollection(this, _assets);
        }

        internal PdfRichMediaContent(PdfCosDictionary dictionary)
        {
            _dictionary = dictionary;
            PdfCosDictionary assetDictionary = _dictionary[PdfNames.Assets] as PdfCosDictionary;

            if (assetDictionary != null)
            {
                // The dictionary already sits under /Assets, so the field is set directly and
                // nothing is written back.
                _assets = new PdfRichMediaAssetCollection(assetDictionary);
            }
            else
            {
                // A missing or non-dictionary /Assets entry is replaced by a new empty collection
                // written through the setter.
                Assets = new PdfRichMediaAssetCollection();
            }

            _configurations = new PdfRichMediaConfigurationCollection(this, _assets);
        }

        internal PdfCosDictionary CosDictionary
        {
            get
            {
                return _dictionary;
            }
            set
            {
                _dictionary = value;
            }
        }
        
        public PdfRichMediaConfigurationCollection Configurations
        {
            get
            {
                return _configurations;
            }
        }

        public PdfRichMediaAssetCollection Assets
        {
            get
            {
                return _assets;
            }
            internal set
            {
                _assets = value;

                // A null collection sets /Assets to null.
                if (_assets != null)
                {
                    _dictionary[PdfNames.Assets] = _assets.CosDictionary;
                }
                else
                {
                    _dictionary[PdfNames.Assets] = null;
                }
            }
        }
    }
}
