/*
 * Wraps a rich media settings dictionary along with its /Activation and /Deactivation entries, as
 * PdfRichMediaActivation and PdfRichMediaDeactivation objects. Both constructors leave both
 * wrappers non-null. Existing entries are wrapped as found. Missing ones are replaced with new
 * defaults, which the internal setters write back into the dictionary.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Annotations
{
    public class PdfRichMediaSettings
    {
        private PdfCosDictionary _dictionary;
        private PdfRichMediaActivation _activation;
        private PdfRichMediaDeactivation _deactivation;

        public PdfRichMediaSettings()
        {
            _dictionary = new PdfCosDictionaryContainer();
            _dictionary[PdfNames.Type] = PdfNames.RichMediaSettings;
            // Uses the setters, not the fields, so both entries are written into the new
            // dictionary.
            MediaActivation = new PdfRichMediaActivation();
            MediaDeactivation = new PdfRichMediaDeactivation();
        }

        internal PdfRichMediaSettings(PdfCosDictionary dictionary)
        {
            _dictionary = dictionary;

            PdfCosDictionary activationDictionary = _dictionary[PdfNames.Activation] as PdfCosDictionary;

            // A dictionary already present is wrapped without being written back; any other value,
            // including none, is replaced by a default.
            if (activationDictionary != null)
            {
                _activation = new PdfRichMediaActivation(activationDictionary);
            }
            else
            {
                MediaActivation = new PdfRichMediaActivation();
            }

            PdfCosDictionary deactivationDictionary = _dictionary[PdfNames.Deactivation] as PdfCosDictionary;

            if (deactivationDictionary != null)
            {
                _deactivation = new PdfRichMediaDeactivation(deactivationDictionary);
            }
            else
            {
                MediaDeactivation = new PdfRichMediaDeactivation();
            }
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

        public PdfRichMediaActivation MediaActivation
        {
            get
            {
                return _activation;
            }
            internal set
            {
                _activation = value;
                // The entry follows the field: a null activation sets /Activation to null,
                // otherwise the wrapper's DisconnectDockingPane value is stored.
                _dictionary[PdfNames.Activation] = _activation != null ? _activation.DisconnectDockingPane : null;
            }
        }

        public PdfRichMediaDeactivation MediaDeactivation
        {
            get
            {
                return _deactivation;
            }
            internal set
            {
                _deactivation = value;
                // Stores the wrapper's DisableActivator value under /Deactivation, or null when
                // the deactivation is null.
                _dictionary[PdfNames.Deactivation] = _deactivation != null ? _deactivation.DisableActivator : null;
            }
        }
    }
}
