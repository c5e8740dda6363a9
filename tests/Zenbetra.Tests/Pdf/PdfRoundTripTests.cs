/*
 * Each test builds a document or raw PDF bytes in memory and usually saves and reopens it through
 * Reopen, which goes through TestPdf.Saved. It then compares what the library reads back with what
 * was put in. The Form helper builds one three-field page that the form-data tests use both as a
 * filled source and as an empty target. ImportFdf wraps FDF entries for a field named "f" so the
 * flag tests can feed field and annotation masks straight to the importer. Text checks go through
 * TestPdf.PageText, and pixel checks go through TestPdf.Rendered, which needs a ghostscript
 * executable named gs.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using Mivoza.Pdf;
using Mivoza.Pdf.Actions;
using Mivoza.Pdf.Annotations;
using Mivoza.Pdf.Content;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core.Exceptions;
using Mivoza.Pdf.Core.Security;
using Mivoza.Pdf.Destinations;
using Mivoza.Pdf.Forms;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.OptionalContent;
using Mivoza.Pdf.Graphics.Svg;
using Xunit;

namespace Zenbetra.Tests.Pdf
{
    /// <summary>
    /// Mivoza.Pdf documents made, saved and opened again by the library: forms and their data (FDF, XML), encryption
    /// on save (RC4, AES-128, AES-256 revision 6), Code 128, standard fonts (WinAnsi and CJK text), SVG drawings,
    /// optional content, free text and highlight annotations, the open action, text search, image data and input
    /// that is not a PDF.
    /// </summary>
    public class PdfRoundTripTests
    {
        /// <summary>
        /// Shared fill for every DrawString call here; only its colour matters to the tests.
        /// </summary>
        private static readonly PdfBrush Black = new PdfBrush(new PdfRgbColor(0, 0, 0));

        /// <summary>
        /// Saves to a byte array and parses a fresh document from it, so every object read back
        /// comes from the written bytes and not from the document still in memory.
        /// </summary>
        private static PdfFixedDocument Reopen(PdfFixedDocument document)
        {
            return new PdfFixedDocument(new MemoryStream(TestPdf.Saved(document)));
        }

        /// <summary>
        /// Builds a page with the fields "name", "agree" and "address.city", in that order, which
        /// the assertions rely on. Passing a null name leaves all three fields empty, and agree and
        /// city are then ignored. The dotted name gives a field nested under a parent "address".
        /// </summary>
        private static PdfFixedDocument Form(string name, bool agree, string city)
        {
            var document = new PdfFixedDocument();
            PdfPage page = document.Pages.Add();
            var text = new PdfTextBoxField("name");
            page.Fields.Add(text);
            // Only the first field gets a visible rectangle; the others keep their default widget
            // geometry.
            text.Widgets[0].VisualRectangle = new PdfVisualRectangle(50, 50, 200, 20);
            var check = new PdfCheckBoxField("agree");
            page.Fields.Add(check);
            var nested = new PdfTextBoxField("address.city");
            page.Fields.Add(nested);
            // A null name is how FormDataIsExportedAndImported gets an empty target with the same
            // field names to import into.
            if (name != null)
            {
                text.Text = name;
                check.Checked = agree;
                nested.Text = city;
            }

            return document;
        }

        /// <summary>
        /// Widget count on the reopened page: three from Form, one added second widget, and two
        /// radio widgets, 3 + 1 + 2 = 6 annotations. The checked box reads back as "Yes", and the
        /// radio value is the export value of its second widget.
        /// </summary>
        [Fact]
        public void FormIsSavedAndReopenedWithItsFields()
        {
            PdfFixedDocument document = Form("Ann", true, "Springfield");
            PdfPage page = document.Pages[0];
            // A second widget, given its font before it joins the field, splits the field from its first widget.
            var second = new PdfTextBoxWidget();
            second.Font = new PdfStandardFont(PdfStandardFontFace.Courier, 12);
            document.Form.Fields["name"].Widgets.Add(second);
            // The widget has to join the page annotations as well as the field, or the page would
            // not hold it after the round trip.
            page.Annotations.Add(second);
            var radio = new PdfRadioButtonField("choice");
            radio.Widgets.Add(new PdfRadioButtonWidget { ExportValue = "A" });
            radio.Widgets.Add(new PdfRadioButtonWidget { ExportValue = "B" });
            page.Fields.Add(radio);
            // Set after both widgets exist, so that "B" can match the export value of an existing
            // widget.
            radio.Value = "B";

            PdfFixedDocument reopened = Reopen(document);

            Assert.Equal(new[] { "name=Ann/2", "agree=Yes/1", "address.city=Springfield/1", "choice=B/2" },
                reopened.Form.Fields.Cast<PdfField>().Select(f => f.Name + "=" + f.Value + "/" + f.Widgets.Count));
            Assert.Equal(6, reopened.Pages[0].Annotations.Count);
        }

        /// <summary>
        /// The same data must survive both FDF and XML. The file name passed to ExportData goes
        /// into the exported data, and the import here does not use it.
        /// </summary>
        [Theory]
        [InlineData(PdfFormDataFormat.FDF)]
        [InlineData(PdfFormDataFormat.XML)]
        public void FormDataIsExportedAndImported(PdfFormDataFormat format)
        {
            var data = new MemoryStream();
            Form("Ann", true, "Springfield").Form.ExportData(data, format, "form.pdf");
            PdfFixedDocument target = Form(null, false, null);

            // A fresh stream over the exported bytes starts reading at position 0; the export
            // stream itself is left at its end.
            target.Form.ImportData(new MemoryStream(data.ToArray()), format);

            Assert.Equal(new object[] { "Ann", "Yes", "Springfield" }, target.Form.Fields.Cast<PdfField>().Select(f => f.Value));
        }

        /// <summary>
        /// XML element names cannot begin with a digit, so the field "1st" checks that the XML
        /// export and import still map the value back to that field.
        /// </summary>
        [Fact]
        public void FieldNamedWithADigitIsExportedToXmlAndImported()
        {
            var documents = new[] { new PdfFixedDocument(), new PdfFixedDocument() };
            foreach (PdfFixedDocument document in documents)
                document.Pages.Add().Fields.Add(new PdfTextBoxField("1st"));
            ((PdfTextBoxField)documents[0].Form.Fields["1st"]).Text = "one";
            var data = new MemoryStream();
            documents[0].Form.ExportData(data, PdfFormDataFormat.XML, "form.pdf");

            documents[1].Form.ImportData(new MemoryStream(data.ToArray()), PdfFormDataFormat.XML);

            Assert.Equal("one", documents[1].Form.Fields["1st"].Value);
        }

        /// <summary>
        /// The field starts as read-only and not exported. The FDF gives a value and an
        /// annotation-flag clear mask /ClrF, but no field-flag entries.
        /// </summary>
        [Fact]
        public void FdfClearMaskClearsOnlyTheFlagsItNames()
        {
            var document = new PdfFixedDocument();
            var field = new PdfTextBoxField("name");
            document.Pages.Add().Fields.Add(field);
            field.ReadOnly = true;
            field.Export = false;
            // A minimal FDF: one object holding the /FDF dictionary, and a trailer whose /Root
            // points at it.
            const string fdf = "%FDF-1.2\n1 0 obj\n<< /FDF << /Fields [ << /T (name) /V (Ann) /ClrF 1 >> ] >> >>\nendobj\ntrailer\n<< /Root 1 0 R >>\n%%EOF\n";

            document.Form.ImportData(new MemoryStream(Encoding.ASCII.GetBytes(fdf)), PdfFormDataFormat.FDF);

            Assert.Equal(new object[] { "Ann", false, false, false }, new object[] { field.Value, field.ReadOnly, field.Required, field.Export });
        }

        // Imports an FDF that gives the field "f" the entries.
        private static void ImportFdf(PdfFixedDocument document, string entries)
        {
            // The entries go inside the field dictionary right after /T, so callers pass raw FDF
            // key and value pairs such as "/SetFf 262144".
            string fdf = "%FDF-1.2\n1 0 obj\n<< /FDF << /Fields [ << /T (f) " + entries + " >> ] >> >>\nendobj\ntrailer\n<< /Root 1 0 R >>\n%%EOF\n";
            document.Form.ImportData(new MemoryStream(Encoding.ASCII.GetBytes(fdf)), PdfFormDataFormat.FDF);
        }

        /// <summary>
        /// Neither mask comes with a full /Ff. The set mask must turn Editable on and the clear
        /// mask must leave Sort off, while the flags the masks do not name keep their defaults.
        /// </summary>
        [Fact]
        public void FdfSetAndClearMasksWithoutTheFullFlagsSetComboBoxFlags()
        {
            var document = new PdfFixedDocument();
            var field = new PdfComboBoxField("f");
            document.Pages.Add().Fields.Add(field);

            ImportFdf(document, "/SetFf 262144 /ClrFf 524288");

            Assert.Equal(new[] { true, false, true, false }, new[] { field.Editable, field.Sort, field.EnableSpellCheck, field.CommitOnSelectionChange });
        }

        /// <summary>
        /// For a list box the set mask turns Sort on and the clear mask keeps
        /// CommitOnSelectionChange off.
        /// </summary>
        [Fact]
        public void FdfSetAndClearMasksWithoutTheFullFlagsSetListBoxFlags()
        {
            var document = new PdfFixedDocument();
            var field = new PdfListBoxField("f");
            document.Pages.Add().Fields.Add(field);

            ImportFdf(document, "/SetFf 524288 /ClrFf 67108864");

            Assert.Equal(new[] { true, false }, new[] { field.Sort, field.CommitOnSelectionChange });
        }

        /// <summary>
        /// Password and SpellCheck are changed from their defaults first, so the test can show
        /// which of them the single clear mask touches. After import SpellCheck reads true and
        /// Password stays true.
        /// </summary>
        [Fact]
        public void FdfClearMaskWithoutTheFullFlagsClearsOnlyTheTextBoxFlagsItNames()
        {
            var document = new PdfFixedDocument();
            var field = new PdfTextBoxField("f");
            document.Pages.Add().Fields.Add(field);
            field.Password = true;
            field.SpellCheck = false;

            ImportFdf(document, "/ClrFf 4194304");

            Assert.Equal(new[] { false, true, true, true, false }, new[] { field.Multiline, field.Password, field.SpellCheck, field.Scroll, field.Comb });
        }

        /// <summary>
        /// A radio field that never had NoToggleToOff set must still read false after a clear mask
        /// that does not name it.
        /// </summary>
        [Fact]
        public void FdfClearMaskWithoutTheNoToggleToOffBitKeepsItOff()
        {
            var document = new PdfFixedDocument();
            var field = new PdfRadioButtonField("f");
            document.Pages.Add().Fields.Add(field);

            ImportFdf(document, "/ClrFf 1");

            Assert.False(field.NoToggleToOff);
        }

        /// <summary>
        /// A 16 by 12 icon is stored with the button. After reopening, setting the caption rebuilds
        /// the appearance, and the icon size must come from the reopened icon object.
        /// </summary>
        [Fact]
        public void ReopenedPushButtonWithAnIconIsRedrawnWhenItsCaptionIsSet()
        {
            var document = new PdfFixedDocument();
            var button = new PdfPushButtonField("go");
            document.Pages.Add().Fields.Add(button);
            var widget = (PdfPushButtonWidget)button.Widgets[0];
            widget.VisualRectangle = new PdfVisualRectangle(50, 50, 100, 30);
            widget.IconLayout = PdfPushButtonIconLayout.IconLeft;
            widget.Icon = new PdfFormXObject(16, 12);

            var reopened = (PdfPushButtonWidget)Reopen(document).Form.Fields["go"].Widgets[0];
            reopened.Caption = "Go";

            Assert.Equal(new[] { 16.0, 12.0 }, new[] { reopened.IconSize.Width, reopened.IconSize.Height });
        }

        /// <summary>
        /// The combo box first selects the listed item "Paris" and is then given the unlisted
        /// "Lyon". The typed text must win both in memory and after the round trip.
        /// </summary>
        [Fact]
        public void EditableComboBoxKeepsATypedValueGivenAfterAListedOne()
        {
            var document = new PdfFixedDocument();
            var combo = new PdfComboBoxField("city");
            document.Pages.Add().Fields.Add(combo);
            combo.Items.Add(new PdfListItem("Paris", "paris"));
            combo.Editable = true;
            combo.SelectedIndex = 0;

            combo.Value = "Lyon";

            Assert.Equal(new object[] { "Lyon", "Lyon" }, new[] { combo.Value, Reopen(document).Form.Fields["city"].Value });
        }

        /// <summary>
        /// The moved widget leaves "first" with none and gives "second" its own widget plus the
        /// moved one, 0 and 2.
        /// </summary>
        [Fact]
        public void WidgetsClearedFromAFieldCanJoinAnother()
        {
            var document = new PdfFixedDocument();
            PdfPage page = document.Pages.Add();
            var first = new PdfTextBoxField("first");
            var second = new PdfTextBoxField("second");
            page.Fields.Add(first);
            page.Fields.Add(second);
            var widget = new PdfTextBoxWidget();
            first.Widgets.Add(widget);

            first.Widgets.Clear();
            second.Widgets.Add(widget);

            PdfFixedDocument reopened = Reopen(document);
            Assert.Equal(new[] { "first/0", "second/2" }, reopened.Form.Fields.Cast<PdfField>().Select(f => f.Name + "/" + f.Widgets.Count));
        }

        /// <summary>
        /// Cases: RC4 with 40 and 128 bit keys, AES with 128 and 256 bit keys. Both the page text
        /// and the Info title are encrypted, and either password must open the file.
        /// </summary>
        [Theory]
        [InlineData(false, 40)]
        [InlineData(false, 128)]
        [InlineData(true, 128)]
        [InlineData(true, 256)]
        public void EncryptedOnSaveReopensWithItsPasswords(bool aes, int keySize)
        {
            var document = new PdfFixedDocument();
            document.Pages.Add().Graphics.DrawString("Secret text", new PdfStandardFont(PdfStandardFontFace.Helvetica, 12), Black, 72, 72);
            document.DocumentInformation = new PdfDocumentInformation { Title = "Secret title" };
            PdfStandardSecurityHandler handler = aes ? (PdfStandardSecurityHandler)new PdfAesSecurityHandler() : new PdfRc4SecurityHandler();
            handler.UserPassword = "user";
            handler.OwnerPassword = "owner";
            handler.KeySize = keySize;
            var stream = new MemoryStream();
            document.Save(stream, handler);

            foreach (string password in new[] { "user", "owner" })
            {
                // Each pass parses the saved bytes afresh, so the user and owner passwords are
                // tried on separate documents.
                var reopened = new PdfFixedDocument(new MemoryStream(stream.ToArray()), password);
                Assert.Equal("Secret text", TestPdf.PageText(reopened.Pages[0]));
                Assert.Equal("Secret title", reopened.DocumentInformation.Title);
            }

            // Any other password must fail with the library's password exception and not with a
            // parse error.
            Assert.Throws<PdfInvalidPasswordException>(() => new PdfFixedDocument(new MemoryStream(stream.ToArray()), "wrong"));
        }

        /// <summary>
        /// Subclass used only to reach the barcode's symbol list and symbol map, which the test
        /// cannot call from outside.
        /// </summary>
        private class Code128 : PdfCode128Barcode
        {
            internal int[] Values()
            {
                // Drops the stop symbol and maps each remaining symbol to its value, so the result
                // is start, data and check values in order.
                return GetBarcodeSymbols().Where(symbol => symbol != stopSymbol).Select(symbol => SymbolMap[symbol].Data).ToArray();
            }
        }

        /// <summary>
        /// Check value for "Hello-123456": 104 + 40·1 + 69·2 + 76·3 + 76·4 + 79·5 + 13·6 + 99·7 +
        /// 12·8 + 34·9 + 56·10 = 2942, and 2942 mod 103 = 58. The six digits go as the pair values
        /// 12, 34 and 56 after 99. For "A": (103 + 33·1) mod 103 = 33.
        /// </summary>
        [Theory]
        [InlineData("Hello-123456", new[] { 104, 40, 69, 76, 76, 79, 13, 99, 12, 34, 56, 58 })]
        [InlineData("A", new[] { 103, 33, 33 })]
        public void Code128ChoosesItsSubsetsAndCheckSymbol(string data, int[] values)
        {
            var barcode = new Code128 { Data = data };
            // The barcode is drawn once on a page before its symbols are read.
            new PdfFixedDocument().Pages.Add().Graphics.DrawBarcode(barcode, 10, 10);

            Assert.Equal(values, barcode.Values());
        }

        [Fact]
        public void StandardFontTextIsReadBack()
        {
            // Curly quotes, dash, bullet, trademark, euro and é all lie outside ASCII. The CJK
            // string needs the CJK standard font.
            const string latin = "\u201Cquoted\u201D \u2013 \u2022 \u2122 \u20AC 5 caf\u00E9";
            const string cjk = "\u65E5\u672C\u8A9E";
            var document = new PdfFixedDocument();
            PdfPage page = document.Pages.Add();
            page.Graphics.DrawString(latin, new PdfStandardFont(PdfStandardFontFace.Helvetica, 12), Black, 72, 72);
            page.Graphics.DrawString(cjk, new PdfStandardFont(PdfStandardFontFace.HeiseiKakuGothicW5, 12), Black, 72, 144);

            // PageText joins fragments with no separator, so the two lines read back as one
            // string.
            Assert.Equal(latin + cjk, TestPdf.PageText(Reopen(document).Pages[0]));
        }

        [Fact]
        public void UnderlinedTextDrawnWithAPenOnlyIsReadBack()
        {
            var font = new PdfStandardFont(PdfStandardFontFace.Helvetica, 12) { Underline = true };
            // Pen only, no brush: the glyphs are outlined. The underline has to be drawn with the
            // pen too, and must not break text extraction.
            var appearance = new PdfStringAppearanceOptions(font, new PdfPen(new PdfRgbColor(255, 0, 0), 1), null);
            var document = new PdfFixedDocument();
            PdfPage page = document.Pages.Add();
            page.Graphics.DrawString("Outlined", appearance, new PdfStringLayoutOptions { X = 72, Y = 72 });
            // Giving a Width sends the string through the wrapping layout, unlike the first call.
            page.Graphics.DrawString("Wrapped", appearance, new PdfStringLayoutOptions { X = 72, Y = 144, Width = 200 });

            Assert.Equal("OutlinedWrapped", TestPdf.PageText(Reopen(document).Pages[0]));
        }

        [Fact]
        public void SvgDrawingShowsItsTextInGroups()
        {
            const string svg = "<svg xmlns='http://www.w3.org/2000/svg' width='200' height='100'><g><text x='10' y='50' font-size='16'>Hello <tspan>SVG</tspan></text></g></svg>";
            var document = new PdfFixedDocument();
            document.Pages.Add().Graphics.DrawFormXObject(new PdfSvgDrawing(new MemoryStream(Encoding.UTF8.GetBytes(svg))), 0, 0, 200, 100);

            // Spaces are removed because how the text and tspan parts split into fragments may add
            // or drop spaces.
            Assert.Equal("HelloSVG", TestPdf.PageText(Reopen(document).Pages[0]).Replace(" ", ""));
        }

        /// <summary>
        /// The viewBox starts at 50,50, so the rectangle from x 50 to 100 should land on the left
        /// half of the 100-point drawing. Case two nests the same viewBox in an inner svg.
        /// </summary>
        [Theory]
        [InlineData("<svg xmlns='http://www.w3.org/2000/svg' width='100' height='100' viewBox='50 50 100 100'><rect x='50' y='50' width='50' height='100' fill='red'/></svg>")]
        [InlineData("<svg xmlns='http://www.w3.org/2000/svg' width='100' height='100'><svg width='100' height='100' viewBox='50 50 100 100'><rect x='50' y='50' width='50' height='100' fill='red'/></svg></svg>")]
        public void SvgViewBoxWithAnOriginMapsItOntoTheDrawing(string svg)
        {
            var document = new PdfFixedDocument();
            PdfPage page = document.Pages.Add();
            // The page is twice as wide as the drawing, so pixel 75,50 lies inside the drawing but
            // outside the red rectangle.
            page.Width = 200;
            page.Height = 100;
            page.Graphics.DrawFormXObject(new PdfSvgDrawing(new MemoryStream(Encoding.UTF8.GetBytes(svg))), 0, 0, 100, 100);
            System.Drawing.Bitmap bitmap = TestPdf.Rendered(TestPdf.Saved(document));

            // Rendered at 72 dpi, one pixel is one point. Pixel 25 maps to viewBox x 75, inside
            // the rectangle (red); pixel 75 maps to x 125, outside it (white). The names are ARGB
            // hex.
            Assert.Equal(new[] { "ffff0000", "ffffffff" }, new[] { bitmap.GetPixel(25, 50).Name, bitmap.GetPixel(75, 50).Name });
        }

        [Fact]
        public void OptionalContentGroupIsWrittenUnderItsResourceName()
        {
            var document = new PdfFixedDocument();
            PdfPageGraphics graphics = document.Pages.Add().Graphics;
            graphics.BeginOptionalContentGroup(new PdfOptionalContentGroup { Name = "Hidden layer", DefaultState = PdfOptionalContentGroupDefaultState.Off });
            graphics.DrawString("Layer text", new PdfStandardFont(PdfStandardFontFace.Helvetica, 12), Black, 72, 72);
            graphics.EndOptionalContentGroup();

            PdfPage page = Reopen(document).Pages[0];

            // Exactly one group must come back, with its name and its Off default. The text inside
            // the group must still be extractable.
            PdfOptionalContentGroup group = Assert.Single(page.OptionalContentGroups);
            Assert.Equal(new object[] { "Hidden layer", PdfOptionalContentGroupDefaultState.Off }, new object[] { group.Name, group.DefaultState });
            Assert.Equal("Layer text", TestPdf.PageText(page));
        }

        /// <summary>
        /// Checks three things after reopening. The open action resolves to the very page object at
        /// index 1. Both annotations keep their type and order. A search for "HELLO" finds both
        /// spellings and returns the text as the page has it.
        /// </summary>
        [Fact]
        public void ReopenedDocumentKeepsItsOpenActionAnnotationsAndSearchText()
        {
            var document = new PdfFixedDocument();
            PdfPage first = document.Pages.Add();
            document.Pages.Add();
            first.Graphics.DrawString("Hello World, hello again", new PdfStandardFont(PdfStandardFontFace.Helvetica, 12), Black, 72, 72);
            document.OpenAction = new PdfGoToAction { Destination = new PdfPageDirectDestination { Page = document.Pages[1] } };
            first.Annotations.Add(new PdfTextMarkupAnnotation());
            var note = new PdfFreeTextAnnotation();
            first.Annotations.Add(note);
            // Font and contents are set after the note joins the page, so its appearance is built
            // once it has a page.
            note.Font = new PdfStandardFont(PdfStandardFontFace.Helvetica, 12);
            note.Contents = "Free text";

            PdfFixedDocument reopened = Reopen(document);

            var destination = (PdfPageDirectDestination)((PdfGoToAction)reopened.OpenAction).Destination;
            Assert.Same(reopened.Pages[1], destination.Page);
            Assert.Equal(new[] { PdfAnnotationType.TextMarkup, PdfAnnotationType.FreeText }, reopened.Pages[0].Annotations.Select(a => a.Type).ToArray());
            Assert.Equal("Free text", ((PdfFreeTextAnnotation)reopened.Pages[0].Annotations[1]).Contents);
            Assert.Equal(new[] { "Hello", "hello" }, new PdfContentExtractor(reopened.Pages[0]).SearchText("HELLO").Cast<PdfTextSearchResult>().Select(r => r.Text));
        }

        /// <summary>
        /// Two separate text objects, "Hello" at x 20 and "World" at x 200. The search string
        /// starts with the space between them, and the match must resolve to only the "World"
        /// fragment.
        /// </summary>
        [Fact]
        public void SearchTextFindsAMatchThatStartsOnTheSpaceBetweenTwoFragments()
        {
            byte[] pdf = TestPdf.OnePage("0 0 400 100", "BT /F1 12 Tf 20 50 Td (Hello) Tj ET BT /F1 12 Tf 200 50 Td (World) Tj ET",
                "<< /Font << /F1 5 0 R >> >>", "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>");

            PdfTextSearchResult result = new PdfContentExtractor(new PdfFixedDocument(new MemoryStream(pdf)).Pages[0]).SearchText(" world").Cast<PdfTextSearchResult>().Single();

            Assert.Equal("World", string.Concat(result.TextFragments.Cast<PdfTextFragment>().Select(f => f.Text)));
        }

        /// <summary>
        /// A 40-character script is replaced by a short one; the saved action must hold exactly the
        /// short script and nothing from the longer one.
        /// </summary>
        [Fact]
        public void JavaScriptActionKeepsAShortScriptSetAfterALongOne()
        {
            var document = new PdfFixedDocument();
            document.Pages.Add();
            var action = new PdfJavaScriptAction { Script = "app.alert('" + new string('x', 40) + "');" };
            action.Script = "app.beep(0);";
            document.OpenAction = action;

            Assert.Equal("app.beep(0);", ((PdfJavaScriptAction)Reopen(document).OpenAction).Script);
        }

        [Fact]
        public void VersionExtensionKeepsItsBaseVersion20()
        {
            var document = new PdfFixedDocument();
            document.Pages.Add();
            document.VersionExtension = new PdfVersionExtension { PdfVersion = PdfVersion.Version20 };

            Assert.Equal(PdfVersion.Version20, Reopen(document).VersionExtension.PdfVersion);
        }

        /// <summary>
        /// 4 × 2 pixels × 3 RGB components = 24 bytes of values 0, 10, ... 230. Saving in the
        /// native format must give those samples back unchanged.
        /// </summary>
        [Fact]
        public void ImageIsSavedInItsNativeData()
        {
            byte[] pixels = Enumerable.Range(0, 4 * 2 * 3).Select(i => (byte)(i * 10)).ToArray();
            // The cm matrix scales the unit image to 40 × 20 points at 10,10. TestPdf.Stream keeps
            // the bytes one to one through Latin-1.
            byte[] pdf = TestPdf.OnePage("0 0 100 100", "q 40 0 0 20 10 10 cm /Im1 Do Q", "<< /XObject << /Im1 5 0 R >> >>",
                TestPdf.Stream("/Type /XObject /Subtype /Image /Width 4 /Height 2 /ColorSpace /DeviceRGB /BitsPerComponent 8", pixels));
            PdfVisualImage image = new PdfContentExtractor(new PdfFixedDocument(new MemoryStream(pdf)).Pages[0]).ExtractImages(true).Cast<PdfVisualImage>().Single();
            var native = new MemoryStream();

            image.Save(native, PdfVisualImageSaveFormat.Native);

            Assert.Equal(pixels, native.ToArray());
        }

        /// <summary>
        /// Points are set and then cleared to null. The rebuilt normal appearance must draw no
        /// path, so no " m" move-to operator may appear in it.
        /// </summary>
        [Theory]
        [InlineData(false)]
        [InlineData(true)]
        public void PolylineOrInkWhosePointsAreClearedIsRedrawnWithoutItsShape(bool ink)
        {
            var document = new PdfFixedDocument();
            PdfMarkupAnnotation annotation = ink ? (PdfMarkupAnnotation)new PdfInkAnnotation() : new PdfPolylineAnnotation();
            document.Pages.Add().Annotations.Add(annotation);
            var points = new[] { new PdfPoint(20, 20), new PdfPoint(180, 180) };
            if (ink) ((PdfInkAnnotation)annotation).Points = new[] { points }; else ((PdfPolylineAnnotation)annotation).Points = points;

            if (ink) ((PdfInkAnnotation)annotation).Points = null; else ((PdfPolylineAnnotation)annotation).Points = null;

            var decoded = new MemoryStream();
            ((PdfCosStream)((PdfCosDictionary)annotation.CosDict["/AP"])["/N"]).DecodedStream.WriteTo(decoded);
            Assert.DoesNotContain(" m", TestPdf.Latin1.GetString(decoded.ToArray()));
        }

        /// <summary>
        /// IconOnly layout has no place for a caption, yet setting one must still leave each text
        /// block both opened and closed, exactly one line "BT" and one "ET".
        /// </summary>
        [Fact]
        public void IconOnlyPushButtonWithACaptionClosesItsTextBlock()
        {
            var document = new PdfFixedDocument();
            var button = new PdfPushButtonField("go");
            document.Pages.Add().Fields.Add(button);
            var widget = (PdfPushButtonWidget)button.Widgets[0];
            widget.VisualRectangle = new PdfVisualRectangle(50, 50, 100, 30);
            widget.IconLayout = PdfPushButtonIconLayout.IconOnly;

            widget.Caption = "Go";

            var decoded = new MemoryStream();
            ((PdfCosStream)((PdfCosDictionary)widget.CosDict["/AP"])["/N"]).DecodedStream.WriteTo(decoded);
            // Split on '\n' so that only whole operator lines count and not BT or ET inside other
            // text.
            string[] lines = TestPdf.Latin1.GetString(decoded.ToArray()).Split('\n');
            Assert.Equal(new[] { 1, 1 }, new[] { lines.Count(l => l == "BT"), lines.Count(l => l == "ET") });
        }

        /// <summary>
        /// The field's /Kids must hold the new widget and not the old one. The old widget loses its
        /// field, and the reopened field has a single widget. A check box widget cannot stand in
        /// for a text box widget.
        /// </summary>
        [Fact]
        public void WidgetReplacedByIndexTakesTheOldOnesPlaceInKids()
        {
            var document = new PdfFixedDocument();
            var field = new PdfTextBoxField("f");
            document.Pages.Add().Fields.Add(field);
            PdfFieldWidget old = field.Widgets[0];
            var widget = new PdfTextBoxWidget();

            field.Widgets[0] = widget;

            var kids = field.FieldDictionary["/Kids"] as PdfCosArray;
            Assert.Equal(new[] { true, false, true, true }, new[] { kids != null && kids.IndexOf(widget.CosDict) != -1, kids != null && kids.IndexOf(old.CosDict) != -1, old.Field == null, Reopen(document).Form.Fields["f"].Widgets.Count == 1 });
            Assert.Throws<ArgumentException>(() => field.Widgets[0] = new PdfCheckBoxWidget());
        }

        /// <summary>
        /// Sort is on before the import. The set mask only turns Editable on and must leave Sort as
        /// it was.
        /// </summary>
        [Fact]
        public void FdfSetMaskKeepsTheComboBoxFlagsItDoesNotName()
        {
            var document = new PdfFixedDocument();
            var field = new PdfComboBoxField("f");
            document.Pages.Add().Fields.Add(field);
            field.Sort = true;

            ImportFdf(document, "/SetFf 262144");

            Assert.Equal(new[] { true, true }, new[] { field.Editable, field.Sort });
        }

        [Fact]
        public void InputThatIsNotAPdfGivesThePdfException()
        {
            // Plain text with no PDF header or structure must give PdfInvalidDataException, not
            // some other exception.
            Assert.Throws<PdfInvalidDataException>(() => new PdfFixedDocument(new MemoryStream(Encoding.ASCII.GetBytes("not a PDF file"))));
        }
    }
}
