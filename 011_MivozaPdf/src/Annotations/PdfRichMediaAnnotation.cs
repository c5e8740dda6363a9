/*
 * Represents a RichMedia annotation whose PdfRichMediaSettings, PdfRichMediaContent and
 * placeholder form wrappers are kept tied to the RichMediaSettings, RichMediaContent and MK/I
 * entries of the annotation dictionary. FlashPayload and FlashFile read and write through the
 * first asset of the content. Setting the payload also wires that asset into the first instance of
 * the first configuration. CreateAppearance either draws the placeholder as a standard appearance
 * or, for a non-standard one, only refreshes the matrix on the existing appearance stream.
 */
namespace Mivoza.Pdf.Annotations
{
    using System;
    using Core;
    using Core.Cos;
    using Graphics;

    public class PdfRichMediaAnnotation : PdfAnnotation
    {
        private PdfRichMediaSettings settings;
        private PdfRichMediaContent content;
        private PdfFormXObject placeholder;
        /// <summary>
        /// A new annotation always gets fresh content and settings whose dictionaries are attached
        /// at once, so the wrappers and the COS entries refer to the same dictionaries from the
        /// start.
        /// </summary>
        public PdfRichMediaAnnotation()
        {
            this.CosDict[PdfNames.Subtype] = PdfNames.RichMedia;
            this.annotationType = PdfAnnotationType.RichMedia;
            this.content = new PdfRichMediaContent();
            this.CosDict[PdfNames.RichMediaContent] = this.content.CosDictionary;
            this.settings = new PdfRichMediaSettings();
            this.CosDict[PdfNames.RichMediaSettings] = this.settings.CosDictionary;
        }

        /// <summary>
        /// When parsing, settings are guaranteed: a missing entry is created and attached. Content
        /// is left null if the entry is absent. A placeholder is taken from the MK/I icon stream,
        /// and any loaded appearance is marked non-standard so CreateAppearance adjusts its matrix
        /// instead of replacing it.
        /// </summary>
        internal PdfRichMediaAnnotation(PdfCosDictionary annotationDictionary)
            : base(annotationDictionary)
        {
            this.annotationType = PdfAnnotationType.RichMedia;
            var settingsDictionary = this.CosDict[PdfNames.RichMediaSettings] as PdfCosDictionary;
            if (settingsDictionary != null)
            {
                this.settings = new PdfRichMediaSettings(settingsDictionary);
            }
            else
            {
                this.settings = new PdfRichMediaSettings();
                this.CosDict[PdfNames.RichMediaSettings] = this.settings.CosDictionary;
            }
            var contentDictionary = this.CosDict[PdfNames.RichMediaContent] as PdfCosDictionary;
            if (contentDictionary != null)
            {
                this.content = new PdfRichMediaContent(contentDictionary);
            }
            var mkDictionary = this.CosDict[PdfNames.MK] as PdfCosDictionary;
            if (mkDictionary != null)
            {
                var iconStream = mkDictionary[PdfNames.I] as PdfCosStream;
                if (iconStream != null)
                {
                    this.placeholder = new PdfFormXObject(iconStream);
                }
            }
            if (this.appearance != null)
            {
                this.isStandardAppearance = false;
            }
        }
 
        public PdfRichMediaSettings Settings
        {
            get
            {
                return this.settings;
            }
            internal set
            {
                this.settings = value;
                // A null settings value removes the entry by storing null under RichMediaSettings.
                this.CosDict[PdfNames.RichMediaSettings] = this.settings != null ? this.settings.CosDictionary : null;
            }
        }
        public PdfRichMediaContent RichMediaContent
        {
            get
            {
                return this.content;
            }
            internal set
            {
                // Only the field changes here. The RichMediaContent entry in the dictionary keeps
                // whatever dictionary it referenced before.
                this.content = value;
            }
        }
        public byte[] FlashPayload
        {
            get
            {
                byte[] result = null;
                // Returns null unless content, a first asset, its DisableActivator and that
                // object's QuoteOptions all exist. The bytes are then read through
                // QuoteOptions.BuildNode.
                if (this.content != null && this.content.Assets != null && this.content.Assets.Count > 0 &&
                    this.content.Assets[0].DisableActivator != null && this.content.Assets[0].DisableActivator.QuoteOptions != null)
                {
                    result = this.content.Assets[0].DisableActivator.QuoteOptions.BuildNode.DisconnectDockingPane;
                }
                return result;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("FlashPayload", "FlashPayload data cannot be null.");
                }
                // Content is created and attached on demand so the asset has somewhere to go.
                if (this.content == null)
                {
                    this.content = new PdfRichMediaContent();
                    this.CosDict[PdfNames.RichMediaContent] = this.content.CosDictionary;
                }
                var flashData = new PdfRichMediaAsset("FlashData", value);
                // With no assets a new collection holding the asset is made. Otherwise only the
                // first asset is replaced, and any later assets are kept.
                if (this.content.Assets == null || this.content.Assets.Count == 0)
                {
                    this.content.Assets = new PdfRichMediaAssetCollection();
                    this.content.Assets.Add(flashData);
                }
                else
                {
                    this.content.Assets[0] = new PdfRichMediaAsset("FlashData", value);
                }
                // Every call appends a new configuration, and a new instance to the first
                // configuration. Only the first instance of the first configuration is pointed at
                // the first asset.
                this.content.Configurations.Add(new PdfRichMediaConfiguration());
                this.content.Configurations[0].Instances.Add(new PdfRichMediaInstance());
                this.content.Configurations[0].Instances[0].Asset = this.content.Assets[0];
            }
        }
        public PdfRichMediaActivationCondition ActivationCondition
        {
            get
            {
                // Defaults to ExplicitActivation when there are no settings or no MediaActivation
                // object.
                var result = PdfRichMediaActivationCondition.ExplicitActivation;
                if (this.settings != null && this.settings.MediaActivation != null)
                {
                    result = this.settings.MediaActivation.ActivationCondition;
                }
                return result;
            }
            set
            {
                // Settings are created and attached if absent, then the condition is stored on
                // their MediaActivation.
                if (this.settings == null)
                {
                    this.settings = new PdfRichMediaSettings();
                    this.CosDict[PdfNames.RichMediaSettings] = this.settings.CosDictionary;
                }
                this.settings.MediaActivation.ActivationCondition = value;
            }
        }
        public PdfRichMediaDeactivationCondition DeactivationCondition
        {
            get
            {
                // Falls back to ExplicitDeactivation only when settings are null.
                var result = PdfRichMediaDeactivationCondition.ExplicitDeactivation;
                if (this.settings != null)
                {
                    result = this.settings.MediaDeactivation.DeactivationCondition;
                }
                return result;
            }
            set
            {
                if (this.settings == null)
                {
                    this.settings = new PdfRichMediaSettings();
                    this.CosDict[PdfNames.RichMediaSettings] = this.settings.CosDictionary;
                }
                this.settings.MediaDeactivation.DeactivationCondition = value;
            }
        }

        public PdfFormXObject Placeholder
        {
            get
            {
                return this.placeholder;
            }
            set
            {
                // Assigning the current placeholder again does nothing, so no rebuild happens.
                if (this.placeholder != value)
                {
                    this.placeholder = value;
                    if (this.placeholder != null)
                    {
                        var mKDictionary = this.CosDict[PdfNames.MK] as PdfCosDictionary;
                        if (mKDictionary == null)
                        {
                            mKDictionary = new PdfCosDictionary();
                            this.CosDict[PdfNames.MK] = mKDictionary;
                        }
                        mKDictionary[PdfNames.I] = this.placeholder.ContentStreamContainer;
                    }
                    else
                    {
                        var mKDictionary = this.CosDict[PdfNames.MK] as PdfCosDictionary;
                        if (mKDictionary != null)
                        {
                            mKDictionary[PdfNames.I] = null;
                            if (mKDictionary.Count == 0)
                            {
                                this.CosDict[PdfNames.MK] = null;
                            }
                        }
                    }
                    // Any change makes the appearance standard again, so a loaded custom
                    // appearance is replaced by one drawn from the placeholder.
                    this.isStandardAppearance = true;
                    CreateAppearance();
                }
            }
        }
        internal override void CreateAppearance()
        {
            // A standard appearance with a placeholder is sized from Rectangle, falling back to
            // VisualRectangle and then to 0x0. The placeholder is stretched over that whole area,
            // and without a placeholder the normal appearance is cleared.
            if (this.isStandardAppearance)
            {
                if (this.placeholder != null)
                {
                    double width = 0;
                    double height = 0;
                    if (this.Rectangle != null)
                    {
                        width = this.Rectangle.Width;
                        height = this.Rectangle.Height;
                    }
                    else if (this.VisualRectangle != null)
                    {
                        width = this.VisualRectangle.Width;
                        height = this.VisualRectangle.Height;
                    }
                    var standardAppearance = new PdfAnnotationAppearance(width, height);
                    standardAppearance.Graphics.DrawFormXObject(this.placeholder, 0, 0, standardAppearance.Width, standardAppearance.Height);
                    this.NormalAppearance = standardAppearance;
                }
                else
                {
                    this.NormalAppearance = null;
                }
            }
            else
            {
                // A non-standard (loaded) appearance keeps its content, and only its Matrix entry
                // is replaced from CreateMatrix.
                PdfCosArray normalMatrix = this.CreateMatrix();
                this.appearance.ContentStreamContainer[PdfNames.Matrix] = normalMatrix;
            }
        }

        public string FlashFile
        {
            get
            {
                // Returns an empty string, not null, when the same first-asset chain as
                // FlashPayload is incomplete. Otherwise the name is read from
                // DisableActivator.BuildNode.
                var result = "";
                if (this.content != null && this.content.Assets != null && this.content.Assets.Count > 0 &&
                    this.content.Assets[0].DisableActivator != null && this.content.Assets[0].DisableActivator.QuoteOptions != null)
                {
                    result = this.content.Assets[0].DisableActivator.BuildNode;
                }
                return result;
            }
            set
            {
                if (string.IsNullOrEmpty(value))
                {
                    // An empty string is rejected too, with the same exception type as null.
                    throw new ArgumentNullException("FlashFile", "FlashFile cannot be null or empty.");
                }
                // Without a first asset, an empty payload makes one. Both the name and the asset
                // name receive the same value, and so does the asset's key in the name tree, which
                // names it when the file is opened again.
                if (this.content == null || this.content.Assets.Count == 0)
                {
                    FlashPayload = new byte[0];
                }
                this.content.Assets[0].DisableActivator.BuildNode = value;
                this.content.Assets[0].AssetName = value;
                ((PdfCosArray)this.content.Assets.CosDictionary[PdfNames.Names])[0] = new PdfCosString(value);
            }
        }
    }
}
