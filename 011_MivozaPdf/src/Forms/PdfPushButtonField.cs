namespace Mivoza.Pdf.Forms
{
    using Core;
    using Core.Cos;
    using Graphics;
    using Pcl;
    using System;

    /// <summary>
    /// Represents a simple clickable button. It does not have any value.
    /// </summary>
    /// <remarks>The field can be constructed using the <see cref="Mivoza.Pdf.Forms.PdfForm.CreateField(string, PdfFieldType)"/> method
    /// setting the filed type to <see cref="Mivoza.Pdf.Forms.PdfFieldType.PushButton"/>.
    /// See <see cref="PdfField"/> documentation for more information how to use</remarks>
    /// <example>Create a new field, set its properties, add it to the form.
    /// <code>
    /// //create a new page
    /// PdfPage page = new PdfPage(PdfPageSize.A4, new PdfMargins(72));
    /// //add it to the document
    /// document.Pages.Add(page);
    /// 
    /// //create a new push button field with its name
    /// PdfPushButtonField field = new PdfPushButtonField("myPushButtonField");
    /// //create a new field widget (preferred way to create widgets)
    /// PdfPushButtonWidget widget = field.CreateWidget(new PdfStandardRectangle(0, 0, 200, 20));
    /// field.Widgets.Add(widget);
    /// 
    /// //add the field to the document
    /// document.Form.Fields.Add(field);
    /// </code>
    /// See <see cref="PdfField"/> class for more code examples</example> 
    /// <seealso cref="Mivoza.Pdf.Forms.PdfPushButtonWidget"/>
    public class PdfPushButtonField : PdfField
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="PdfPushButtonField"/> class.
        /// </summary>
        /// <param name="name">The name of the field that will be are a part of the field full name.</param>
        public PdfPushButtonField(string name)
            : base(name)
        {
            this.CheckFieldNamePartValidity(name);
            this.Type = PdfFieldType.PushButton;

            this.FieldDictionary[PdfNames.FT] = PdfNames.Btn;
            // Ff bit 17 (1 << 16 = 65536) marks this button field as a push button.
            this.FieldDictionary[PdfNames.Ff] = new PdfCosNumber(1 << 16);
            this.FieldDictionary[PdfNames.Type] = PdfNames.Annot;
            this.FieldDictionary[PdfNames.Subtype] = PdfNames.Widget;
            this.FieldDictionary[PdfNames.H] = PdfNames.I;
            // This is a 1x1 placeholder rectangle at the origin.
            this.FieldDictionary[PdfNames.Rect] = new PdfCosArray(new double[] { 0, 0, 1, 1 });
            // F value 4 is the annotation Print flag.
            this.FieldDictionary[PdfNames.F] = new PdfCosNumber(4);
            this.FieldDictionary[PdfNames.T] = new PdfCosString(name);

            PdfCosDictionary dict = new PdfCosDictionary();
            // The border style is solid with a width of 1.
            dict[PdfNames.S] = PdfNames.S;
            dict[PdfNames.W] = new PdfCosNumber(1);

            this.FieldDictionary[PdfNames.BS] = dict;

            this.ParentField = FieldDictionaryHelper.ExitDrive(this.FieldDictionary);

            this.InitializeField();

            // Widgets[0] has to exist at this point. New buttons default to black 10 pt Helvetica.
            this.Widgets[0].Font = new PdfStandardFont(PdfStandardFontFace.Helvetica, 10);
            this.Widgets[0].TextColor = new PdfRgbColor(0, 0, 0);

        }

        /// <summary>
        /// The given dictionary is used as is. The name is stored only when checkName is true.
        /// </summary>
        internal PdfPushButtonField(string name, PdfCosDictionary dict, bool checkName)
            : base(name)
        {
            this.Type = PdfFieldType.PushButton;
            this.FieldDictionary = dict;

            if (checkName)
            {
                this.name = name;
                this.ParentField = FieldDictionaryHelper.ExitDrive(this.FieldDictionary);
            }

            this.InitializeField();
        }

        /// <summary>
        /// Gets or sets caption text that is shown on the field.
        /// </summary>
        public string Caption
        {
            get
            {
                // The caption lives on the first widget, which is expected to be a
                // PdfPushButtonWidget.
                return (this.Widgets[0] as PdfPushButtonWidget).Caption;
            }

            set
            {
                (this.Widgets[0] as PdfPushButtonWidget).Caption = value;
            }
        }

        /// <summary>
        /// Gets or sets the alternate name (alias) of the form field. 
        /// If the alternate name is empty string, field's caption value is returned.
        /// </summary>
        public override string AlternateName
        {
            get
            {
                string result = base.AlternateName;
                // Only an empty alias falls back to the caption. A null alias is returned
                // unchanged.
                if (result == "")
                {
                    result = Caption;
                }
                return result;
            }
            set
            {
                base.AlternateName = value; 
            }
        }
    }
}
