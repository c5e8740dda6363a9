namespace Mivoza.Pdf.Forms
{
    using Annotations;
    using Core;
    using Core.Cos;
    using Graphics;
    using Pcl;
    using System;

    /// <summary>
    /// Represents the widget annotation in the list box pdf field.
    /// </summary>
    /// <remarks>The widget can be constructed using the <see cref="PdfListBoxField.CreateWidget"/> method.
    /// See <see cref="PdfField"/> documentation for more information on how to use</remarks>
    /// <example>Create a new field, set its properties, add it to the form.
    /// <code>
    /// //create a new page
    /// PdfPage page = new PdfPage(PdfPageSize.A4, new PdfMargins(72));
    /// //add it to the document
    /// document.Pages.Add(page);
    ///
    /// //create a new list box field with its name
    /// PdfListBoxField field = new PdfListBoxField("myComboBoxField");
    /// //create a new field widget (preferred way to create widgets)
    /// PdfListBoxWidget widget = field.CreateWidget(new PdfStandardRectangle(0, 0, 200, 20));
    ///
    /// field.Widgets.Add(widget);
    /// //add the field to the document
    /// document.Form.Fields.Add(field);
    /// </code>
    /// See <see cref="PdfField"/> class for more code examples</example>
    /// <seealso cref="PdfListBoxField"/>
    /// <seealso cref="PdfField.Widgets"/>
    /// <seealso cref="PdfListBoxWidget"/>
    /// <seealso cref="PdfForm.Fields"/>
    public class PdfListBoxWidget : PdfFieldWidget
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="PdfListBoxWidget"/> class.
        /// </summary>
        /// <remarks>The widget can be constructed using the <see cref="PdfListBoxField.CreateWidget"/> method.
        /// See <see cref="PdfField"/> documentation for more information how to use</remarks>
        /// <example>Create a new field, set its properties, add it to the form.
        /// <code>
        /// //create a new page
        /// PdfPage newPage = new PdfPage(PdfPageSize.A4, new PdfMargins(72));
        /// //add it to the document
        /// document.Pages.Add(newPage);
        /// 
        /// //create a new list box field with its name
        /// PdfListBoxField field = new PdfListBoxField("aListBoxField");
        /// //create a new field widget (preferred way to create widgets)
        /// PdfListBoxWidget widget = field.CreateWidget(new PdfStandardRectangle(0, 0, 200, 40));
        /// field.Widgets.Add(widget);
        /// 
        /// //set some properties
        /// field.Items.Add(new PdfListItem("item1", "value1"));
        /// field.Items.Add(new PdfListItem("item2", "value2"));
        /// field.Items.Add(new PdfListItem("item3", "value3"));
        /// field.MultiSelect = true;
        /// 
        /// //add the field to the document
        /// document.Form.Fields.Add(field);
        /// </code>
        /// See <see cref="PdfField"/> class for more code examples</example> 
        /// <seealso cref="PdfListBoxField"/>
        /// <seealso cref="PdfField.Widgets"/>
        /// <seealso cref="PdfListBoxWidget"/>
        /// <seealso cref="PdfForm.Fields"/>
        public PdfListBoxWidget()
            : base()
        {

        }

        /// <summary>
        /// Initializes a new instance of the <see cref="PdfListBoxWidget"/> class.
        /// </summary>
        /// <remarks>The widget can be constructed using the <see cref="PdfListBoxField.CreateWidget"/> method.
        /// See <see cref="PdfField"/> documentation for more information how to use</remarks>
        /// <example>Create a new field, set its properties, add it to the form.
        /// <code>
        /// //create a new page
        /// PdfPage newPage = new PdfPage(PdfPageSize.A4, new PdfMargins(72));
        /// //add it to the document
        /// document.Pages.Add(newPage);
        /// 
        /// //create a new list box field with its name
        /// PdfListBoxField field = new PdfListBoxField("aListBoxField");
        /// //create a new field widget (preferred way to create widgets)
        /// PdfListBoxWidget widget = field.CreateWidget(new PdfStandardRectangle(0, 0, 200, 40));
        /// field.Widgets.Add(widget);
        /// 
        /// //set some properties
        /// field.Items.Add(new PdfListItem("item1", "value1"));
        /// field.Items.Add(new PdfListItem("item2", "value2"));
        /// field.Items.Add(new PdfListItem("item3", "value3"));
        /// field.MultiSelect = true;
        /// 
        /// //add the field to the document
        /// document.Form.Fields.Add(field);
        /// </code>
        /// See <see cref="PdfField"/> class for more code examples</example> 
        /// <seealso cref="PdfListBoxField"/>
        /// <seealso cref="PdfField.Widgets"/>
        /// <seealso cref="PdfListBoxWidget"/>
        /// <seealso cref="PdfForm.Fields"/>
        internal PdfListBoxWidget(PdfCosDictionary dict)
            : base(dict)
        {

        }

        internal PdfListBoxField ListBoxField
        {
            get
            {
                return this.Field as PdfListBoxField;
            }
        }

        internal override void CreateAppearance()
        {
            if (this.Rectangle.IsEmpty)
            {
                return;
            }

            PdfStandardRectangle r = this.Rectangle;
            int rotate = this.Rotation;
            double w = r.Width;
            double h = r.Height;

            switch (rotate)
            {
                case 90:
                case 270:
                case -90:
                case -270:
                    {
                        double tmp = w;
                        w = h;
                        h = tmp;
                        break;
                    }
            }

            // For rotations of 90 or 270 degrees in either direction the sides are swapped first,
            // so a 200x40 rectangle gives a 40x200 appearance box. Any other value, 180 included,
            // keeps the rectangle's sides.
            this.NormalAppearance = new PdfAnnotationAppearance(w, h);
            this.NormalAppearance.Graphics.Reset();

            PdfCosArray matrix = this.CreateMatrix();

            this.appearance.ContentStreamContainer[PdfNames.Matrix] = matrix;
            this.CloseNode(this.appearance);
            double[] th = this.ResolveAssembly(this.appearance, false);

            ContentStreamBuilder.AddRotatedRectangle(this.appearance.Graphics.ContentStream.InternalStream, th[0], th[1], w - th[0] - th[2], h - th[1] - th[3], 0);
            ContentStreamBuilder.ClipNonzero(this.appearance.Graphics.ContentStream.InternalStream);

            // Without a font only the frame is drawn, and the DR, DA and item text steps below are
            // skipped.
            if (this.Font == null)
            {
                return;
            }

            PdfCosDictionary daDict = this.CosDict[PdfNames.DR] as PdfCosDictionary;
            if (daDict == null)
            {
                daDict = new PdfCosDictionary();
                this.CosDict[PdfNames.DR] = daDict;
            }

            PdfCosDictionary res = new PdfCosDictionary();
            // The font dictionary under DR is replaced rather than merged, so afterwards it holds
            // only this widget's font.
            daDict[PdfNames.Font] = res;
            res[this.Font.Label] = this.Font.CosDictionary;

            string fl = this.SortMethod(this.Font, this.TextColor);

            this.CosDict[PdfNames.DA] = new PdfCosString(fl);
           
            // The appearance stream gets its own font resource under the same name that DA uses,
            // because the content stream selects the font by that name.
            PdfCosDictionary apRes = this.appearance.ContentStreamContainer[PdfNames.Resources] as PdfCosDictionary;
            if (apRes == null)
            {
                apRes = new PdfCosDictionary();
                this.appearance.ContentStreamContainer[PdfNames.Resources] = apRes;
            }

            PdfCosDictionary apRof = apRes[PdfNames.Font] as PdfCosDictionary;
            if (apRof == null)
            {
                apRof = new PdfCosDictionary();
                apRes[PdfNames.Font] = apRof;
            }

            apRof[this.Font.Label] = this.Font.CosDictionary;

            PdfCosArray procset = new PdfCosArray();
            procset.Add(PdfNames.PDF);
            procset.Add(PdfNames.Text);
            procset.Add(PdfNames.ImageC);
            procset.Add(PdfNames.ImageB);
            procset.Add(PdfNames.ImageI);

            apRes[PdfNames.ProcSet] = procset;

            double ro;
            
            // Each row is 1.2 times the font size, so a 10 pt font gives rows 12 units high.
            ro = 1.2000000476837158;

            double fo;
            fo = this.Font.Size * ro;

            // The first baseline sits one font size below the top inset. If the box is shorter
            // than the font, it is clamped to 1.
            double fp = h - th[3] - this.Font.Size;

            if (fp < 0)
            {
                fp = 1;
            }

            // This is the number of whole rows that fit between the top and bottom insets. For
            // example, a height of 40, insets of 2 each and 12-unit rows gives 3.
            int items = (int)((h - th[1] - th[3]) / fo);

            int startIndex = 0;
            int endIndex = this.ListBoxField.Items.Count - 1;

            // When not every item fits, the window scrolls so that a selected item below the first
            // page becomes the last visible row. Otherwise the first rows are shown. With 3 rows
            // and selected index 5, items 3 to 5 are drawn.
            if (items < this.ListBoxField.Items.Count)
            {
                if (this.ListBoxField.SelectedIndex != -1)
                {
                    if (this.ListBoxField.SelectedIndex >= items)
                    {
                        endIndex = this.ListBoxField.SelectedIndex;
                        startIndex = endIndex - items + 1;
                    }
                    else
                    {
                        endIndex = items - 1;
                    }
                }
                else
                {
                    endIndex = items - 1;
                }
            }
            
            // The /Tx BMC marked-content block opened here is closed by the EMC written after ET.
            PdfSyntaxWriter.WriteText(this.appearance.Graphics.ContentStream.InternalStream, "/Tx BMC\n");

            // The highlight is painted before BT so the item text lands on top of it. The row
            // offset counts from startIndex, so it follows the scrolled window.
            if (this.ListBoxField.SelectedIndex != -1)
            {
                int lineCount = this.ListBoxField.SelectedIndex - startIndex;
                double yin = h - th[3] * 2 - fo;
                double yf = yin - lineCount * fo;

                PdfBrush brush = new PdfBrush(new PdfRgbColor(0, 0, 224));
                this.appearance.Graphics.DrawRectangle(brush, 0, yf, w, fo);
            }

            PdfSyntaxWriter.WriteText(this.appearance.Graphics.ContentStream.InternalStream, "BT\n");

            // The same DA string is written inside the text object to set its font and color.
            string defApText;
            defApText = this.SortMethod(this.Font, this.TextColor);


            PdfSyntaxWriter.WriteText(this.appearance.Graphics.ContentStream.InternalStream, defApText);
            PdfSyntaxWriter.WriteText(this.appearance.Graphics.ContentStream.InternalStream, "\n");


            double y;
            y = fp;

            double x;
            // Text starts at twice the left inset and never less than 2 units from the edge.
            x = Math.Max(th[0] * 2, 2);

            for (int i = startIndex; i <= endIndex; ++i)
            {
                PdfSyntaxWriter.WriteReals(this.appearance.Graphics.ContentStream.InternalStream, new double[] { x, y });
                PdfSyntaxWriter.WriteText(this.appearance.Graphics.ContentStream.InternalStream, "Td\n");

                byte[] ch = this.Font.InternalEncodeString(this.ListBoxField.Items[i].Name);
                this.appearance.Graphics.ContentStream.InternalStream.Write(ch, 0, ch.Length);

                PdfSyntaxWriter.WriteText(this.appearance.Graphics.ContentStream.InternalStream, " Tj\n");

                // Td is relative after the first row, so x 0 and a negative row height move one
                // row straight down.
                x = 0;
                y = -this.Font.Size * ro;

            }
        
            PdfSyntaxWriter.WriteText(this.appearance.Graphics.ContentStream.InternalStream, "ET\nEMC\n");

            this.appearance.Graphics.CompressAndClose();
        }
    }
}
