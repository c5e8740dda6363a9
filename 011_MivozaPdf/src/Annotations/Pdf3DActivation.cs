/*
 * Maps a 3D activation dictionary, held in the base class's DisableActivator, to typed properties:
 * the names under /A, /AIS, /D and /DIS become enum values, and /TB and /NP become booleans. The
 * public constructor runs every setter, so a new dictionary holds an explicit entry for each key.
 * The internal constructor wraps an existing dictionary untouched. Getters turn a missing or
 * unrecognised entry into a fixed fallback value, and setters map any unlisted enum value to a
 * default symbol.
 */
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;

namespace Mivoza.Pdf.Annotations
{
    /// <summary>
    /// Represents 3D activation class
    /// </summary>
    public class Pdf3DActivation: Pdf3DEntity
    {
        /// <summary>
        /// Creates new instance of Pdf3DActivation
        /// </summary>
        public Pdf3DActivation()
        {
            // Each setter writes its own key, so a new instance ends up with /A /XA, /AIS /L, /D
            // /PI, /DIS /U, /TB true and /NP false.
            ActivationMode = Pdf3DActivationMode.ExplicitActivation;
            ActivationState = Pdf3DActivationState.Live;
            DeactivationMode = Pdf3DDeactivationMode.PageInvisible;
            DeactivationState = Pdf3DDeactivationState.Uninstantiated;
            ShowToolbar = true;
            ShowUserInterface = false;
        }

        /// <summary>
        /// No defaults are written here, so properties of a parsed dictionary show only what it
        /// contains, plus the getters' fallbacks.
        /// </summary>
        internal Pdf3DActivation(PdfCosDictionary cosDictionary) : base(cosDictionary) 
        { 
        }

        /// <summary>
        /// Gets or sets model activation mode
        /// </summary>
        public Pdf3DActivationMode ActivationMode
        {
            get
            {
                Pdf3DActivationMode mode = Pdf3DActivationMode.ExplicitActivation;

                // A missing /A reads as an empty string and, like any other unlisted symbol,
                // leaves the ExplicitActivation fallback in place.
                switch (this.DisableActivator.GetKeyValueAsString("/A", ""))
                {
                    case "/PO":
                        mode = Pdf3DActivationMode.PageOpen;
                        break;
                    case "/PV":
                        mode = Pdf3DActivationMode.PageVisible;
                        break;
                    case "/XA":
                        mode = Pdf3DActivationMode.ExplicitActivation;
                        break;
                }

                return mode;
            }
            set
            {
                // Any value other than PageOpen or PageVisible, including ExplicitActivation, is
                // stored as /XA.
                string symbol = "/XA";

                switch (value)
                {
                    case Pdf3DActivationMode.PageOpen:
                        symbol = "/PO";
                        break;
                    case Pdf3DActivationMode.PageVisible:
                        symbol = "/PV";
                        break;
                }

                DisableActivator[PdfNames.A] = PdfNames.GetMatchingName(symbol);
            }
        }

        /// <summary>
        /// Gets or sets model activation state during model activation
        /// </summary>
        public Pdf3DActivationState ActivationState
        {
            get
            {

                // A missing /AIS defaults to /L and so reads as Live; every other symbol,
                // recognised or not, reads as Instantiated.
                string symbol = this.DisableActivator.GetKeyValueAsString("/AIS", "/L");

                Pdf3DActivationState state = symbol == "/L" ? Pdf3DActivationState.Live : Pdf3DActivationState.Instantiated;

                return state;
            }
            set
            {
                // Only Live maps to /L; every other enum value is written as /I.
                string symbol = value == Pdf3DActivationState.Live ? "/L" : "/I";

                DisableActivator[PdfNames.AIS] = PdfNames.GetMatchingName(symbol);
            }
        }

        /// <summary>
        /// Gets or sets model deactivation mode
        /// </summary>
        public Pdf3DDeactivationMode DeactivationMode
        {
            get
            {
                Pdf3DDeactivationMode mode = Pdf3DDeactivationMode.ExplicitDeactivation;

                // Only /PC and /PI are recognised. A missing entry reads as PageInvisible; /XD and
                // unknown symbols read as ExplicitDeactivation.
                switch (this.DisableActivator.GetKeyValueAsString("/D", "/PI"))
                {
                    case "/PC":
                        mode = Pdf3DDeactivationMode.PageClose;
                        break;
                    case "/PI":
                        mode = Pdf3DDeactivationMode.PageInvisible;
                        break;
                }

                return mode;
            }
            set
            {
                // Values other than PageClose and PageInvisible are stored as /XD, which the
                // getter reads back as ExplicitDeactivation through its fallback.
                string symbol = "/XD";

                switch (value)
                {
                    case Pdf3DDeactivationMode.PageClose:
                        symbol = "/PC";
                        break;
                    case Pdf3DDeactivationMode.PageInvisible:
                        symbol = "/PI";
                        break;
                }

                DisableActivator[PdfNames.D] = PdfNames.GetMatchingName(symbol);
            }
        }

        /// <summary>
        /// Gets or sets model state during model deactivation
        /// </summary>
        public Pdf3DDeactivationState DeactivationState
        {
            get
            {
                // Missing /DIS, /U and any unknown symbol all leave Uninstantiated, so only /L and
                // /I change the result.
                Pdf3DDeactivationState state = Pdf3DDeactivationState.Uninstantiated;

                switch (this.DisableActivator.GetKeyValueAsString("/DIS", ""))
                {
                    case "/L":
                        {
                            state = Pdf3DDeactivationState.Live;
                            break;
                        }
                    case "/I":
                        {
                            state = Pdf3DDeactivationState.Instantiated;
                            break;
                        }
                }

                return state;
            }
            set
            {
                // Any value other than Live or Instantiated is written as /U.
                string symbol = "/U";

                switch (value)
                {
                    case Pdf3DDeactivationState.Live:
                        {
                            symbol = "/L";
                            break;
                        }
                    case Pdf3DDeactivationState.Instantiated:
                        {
                            symbol = "/I";
                            break;
                        }
                }

                DisableActivator[PdfNames.DIS] = PdfNames.GetMatchingName(symbol);
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether toolbar should be shown
        /// </summary>
        public bool ShowToolbar
        {
            get
            {
                // A missing /TB reads as true, the same value a new instance stores.
                return this.DisableActivator.GetKeyValueAsBool("/TB", true);
            }
            set
            {
                DisableActivator[PdfNames.TB] = new PdfCosBoolean(value);
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether user interface should be shown
        /// </summary>
        public bool ShowUserInterface
        {
            get
            {
                // A missing /NP reads as false, the same value a new instance stores here.
                return this.DisableActivator.GetKeyValueAsBool("/NP", false);
            }
            set
            {
                DisableActivator[PdfNames.NP] = new PdfCosBoolean(value);
            }
        }
    }
}
