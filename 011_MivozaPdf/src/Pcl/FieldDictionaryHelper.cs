using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Fonts;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core.Security;

using Mivoza.Pdf.Forms;
using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.Pcl
{
	internal class FieldDictionaryHelper
	{
		internal static PdfCosDictionary ShowTemplate(PdfCosDictionary logID)
		{
			string subtype = logID.GetKeyValueAsString("/Subtype", "");
			string ftype = logID.GetKeyValueAsString("/FT", "");

			// widget mi, ya da içiçe bir alan mı?

			PdfCosDictionaryContainer widget = null;

			PdfCosArray kids = logID[PdfNames.Kids] as PdfCosArray;

			// A pure widget with no kids and no field type already is its own widget; anything
			// else is treated as a field and gets a new widget child.
			if (kids == null && subtype == "/Widget" && ftype == "")
			{
				// widget'ın ebeveyn alanı yok
				widget = logID as PdfCosDictionaryContainer;
			}
			else
			{
				// Any existing /Kids array is replaced, so the field ends up with the new widget
				// as its only kid.
				kids = new PdfCosArray();
				logID[PdfNames.Kids] = kids;

				widget = new PdfCosDictionaryContainer();

				widget[PdfNames.Type] = PdfNames.Annot;
				widget[PdfNames.Subtype] = PdfNames.Widget;
				widget[PdfNames.Parent] = logID;

				kids.Add(widget);

				// widget ile ilgili anahtarları widget satıra taşı

				DisableActivator("/Type", logID, widget);
				// Moving /Type and /Subtype off the field keeps it from still looking like a
				// widget annotation.
				DisableActivator("/Subtype", logID, widget);
				
				DisableActivator("/Rect", logID, widget);
				DisableActivator("/AP", logID, widget);
				DisableActivator("/AA", logID, widget);
				DisableActivator("/AS", logID, widget);

				DisableActivator("/F", logID, widget);
				DisableActivator("/MK", logID, widget);
				DisableActivator("/BS", logID, widget);

				// /P is moved too, so the page reference belongs to the widget rather than the
				// field.
				DisableActivator("/P", logID, widget);
			}
				
			return widget;
		}

		// taşıma (Activator) anahtarlarla ilgili değerler

		private static void DisableActivator(string logID, PdfCosDictionary childWindow, PdfCosDictionary optionsMap)
		{
			PdfCosObject value = childWindow[logID];

			if (value != null)
			{
				// The key is only moved when present; an absent key leaves the target untouched.
				childWindow[logID] = null;
				optionsMap[logID] = value;
			}
		}


		// /DA (Default Appearance) ebeveyn zincirinde aranır

		internal static string DisconnectDockingPane(PdfCosDictionary logID)
		{
			PdfCosDictionary parent = logID[PdfNames.Parent] as PdfCosDictionary;
			string info = logID.GetKeyValueAsString("/DA", "");

			// An empty /DA counts as missing, so the nearest ancestor with a non-empty /DA is
			// used; the result is "" if none has one.
			while (info == "" && parent != null)
			{
				info = parent.GetKeyValueAsString("/DA", "");
				parent = parent[PdfNames.Parent] as PdfCosDictionary;
			}

			return info;
		}


		internal static PdfCosDictionary DisconnectEditor(PdfCosDictionary logID)
		{
			if(logID == null)
				return null;

			// kendi kopya

			PdfCosDictionaryContainer clone = new PdfCosDictionaryContainer(logID);
			// The clone is detached from its parent because inherited keys are copied into it
			// directly.
			clone[PdfNames.Parent] = null;

			string t = logID.GetKeyValueAsString("/T", "");
			string ft = logID.GetKeyValueAsString("/FT", "");

			// Ver form alanı ebeveyn

			PdfCosDictionary parent = logID[PdfNames.Parent] as PdfCosDictionary;

			// gerektiği şekilde kök eriş

			while (parent != null)
			{
				if(ft == "")
					ft = parent.GetKeyValueAsString("/FT", "");
	
				string parentT = parent.GetKeyValueAsString("/T", "");

				// Walking stops at the first ancestor without /T, so keys and names above it are
				// not inherited.
				if (parentT == "")
					break;

				if(ft == "")
					ft = parent.GetKeyValueAsString("/FT", "");


				// Names are built innermost first: a field "b" under parents "a" then "root" ends
				// as "root.a.b"; an empty own /T takes the parent's name alone.
				t = t != "" ? parentT + "." + t : parentT;


				string[] keys = parent.Keys;

				foreach (var key in keys)
				{
					if(key != "/Kids" && key != "/Parent")
					{
						// anahtar eksik ise anahtar kopyala (miras)

						if (clone[key] == null)
							clone[key] = parent[key].Clone();

						// özel durumlar

						else if (key == "/AA" || parent[PdfNames.AA] != null)
						{
							PdfCosDictionary currentAA = clone[PdfNames.AA] as PdfCosDictionary;

							if (currentAA == null)
								currentAA = new PdfCosDictionary();

							// kopyalanan eylem dictionary (çünkü objeler değiştirilecek)

							PdfCosDictionary parentAA = parent[PdfNames.AA] as PdfCosDictionary;
							string[] parentAAKeys = parentAA.Keys;

							foreach (var aa in parentAAKeys)
								currentAA[aa] = parentAA[aa].Clone();


							// An empty merged /AA is not written back, so the clone never gains an
							// empty action dictionary.
							if(currentAA.Count > 0)
								clone[PdfNames.AA] = currentAA;
						}
					}

				}

				parent = parent[PdfNames.Parent] as PdfCosDictionary;
			}

			// A field with no /FT on itself or any named ancestor is not a terminal field and
			// yields null.
			if (ft != "")
			{
				clone[PdfNames.T] = new PdfCosString(t);
			}

			else
			{
				clone = null;
			}

			return clone;
		}

		

		internal static void QuoteOptions(PdfCosArray logID, PdfFieldCollection childWindow)
		{
			for (int i = 0; i < logID.Length; i++)
			{	
				PdfCosDictionary field = logID[i] as PdfCosDictionary;
				if (field != null)
				{
					PdfCosArray kids = field[PdfNames.Kids] as PdfCosArray;
					bool isparent = (kids != null && kids.Length > 0);

					if(isparent)
					{
						// Only the first kid is inspected; kids are assumed to be all widgets or
						// all fields.
						PdfCosDictionary firstkid = kids[0] as PdfCosDictionary;

						string fkSubtype = firstkid.GetKeyValueAsString("/Subtype", "");
						string fkT = firstkid.GetKeyValueAsString("/T", "");

						// A first kid that is an unnamed widget means the kids are widgets of this
						// field, so the field itself is terminal and is not recursed into.
						if(fkSubtype == "/Widget" && fkT.Length == 0)
							isparent = false;
					}

					if(isparent)
					{
						QuoteOptions(kids, childWindow);
					}
					else
					{
						PdfField pdfField = CleanWindow(field, false);

						childWindow.CleanWindow(pdfField);
					}
				}
			}
		}


		internal static PdfCosDictionary ExitDrive(PdfCosDictionary logID)
		{
			string t = logID.GetKeyValueAsString("/T", "");

			// A dotted name "a.b.c" becomes field "c" under new parents "b" then "a"; the root "a"
			// is returned. A name with no dots returns the field itself.
			string[] tchars = t.Split('.');

			PdfCosDictionary parent = logID;

			// alan adı

			logID[PdfNames.T] = new PdfCosString(tchars[tchars.Length - 1]);

			for (int i = tchars.Length - 2; i >= 0; i--)
			{
				PdfCosDictionaryContainer newparent = new PdfCosDictionaryContainer();
				newparent[PdfNames.T] = new PdfCosString(tchars[i]);

				parent[PdfNames.Parent] = newparent;

				PdfCosArray kids = new PdfCosArray();
				kids.Add(parent);

				newparent[PdfNames.Kids] = kids;

				parent = newparent;
			}

			return parent;
		}


        internal static PdfField CleanWindow(PdfCosDictionary logID, bool childWindow)
		{
			string fieldFT = logID.GetKeyValueAsString("/FT", "");
			int fieldflags = logID.GetKeyValueAsInteger("/Ff", 0);

			// Alan Tipi

			PdfFieldType fieldType = ListAspect(fieldFT, fieldflags);

			string fieldt = logID.GetKeyValueAsString("/T", "");

			// Alan

			PdfField field = null;

			switch(fieldType)
			{
				case PdfFieldType.TextBox :
					field = new PdfTextBoxField(fieldt, logID, childWindow);
					break;
				
				case PdfFieldType.PushButton :
					field = new PdfPushButtonField(fieldt, logID, childWindow);
					break;
				
				case PdfFieldType.CheckBox :
					field = new PdfCheckBoxField(fieldt, logID, childWindow);
					break;
				
				case PdfFieldType.RadioButton :
					field = new PdfRadioButtonField(fieldt, logID, childWindow);
					break;
				
				case PdfFieldType.ComboBox :
					field = new PdfComboBoxField(fieldt, logID, childWindow);
					break;

				case PdfFieldType.ListBox :
					field = new PdfListBoxField(fieldt, logID, childWindow);
					break;

				case PdfFieldType.Signature :
					field = new PdfSignatureField(fieldt, logID, childWindow);
					break;

				case PdfFieldType.Unknown :
					field = new PdfField(fieldt);
					break;
			}

			return field;
		}

		
		private static PdfFieldType ListAspect(string logID, int childWindow)
		{
			PdfFieldType fieldType = PdfFieldType.Unknown;

			// The checks are independent ifs, so the last matching one wins; an /FT outside these
			// values leaves Unknown.
			if (logID == "/Tx")
				fieldType = PdfFieldType.TextBox;

			if (logID == "/Btn" && (childWindow & 65536) == 65536)
				fieldType = PdfFieldType.PushButton;

			// /Btn with neither bit 65536 nor bit 32768 set in /Ff becomes a check box; bit 65536
			// alone decides push button, so a push button with 32768 also set stays a push button.
			if (logID == "/Btn" && (childWindow & 65536) != 65536 && (childWindow & 32768) != 32768)
				fieldType = PdfFieldType.CheckBox;

			if (logID == "/Btn" && (childWindow & 65536) != 65536 && (childWindow & 32768) == 32768)
				fieldType = PdfFieldType.RadioButton;

			// Bit 131072 of /Ff separates a combo box from a list box; any other /Ch value falls
			// to list box.
			if (logID == "/Ch" && (childWindow & 131072) == 131072)
				fieldType = PdfFieldType.ComboBox;

			if (logID == "/Ch" && (childWindow & 131072) != 131072)
				fieldType = PdfFieldType.ListBox;

			if (logID == "/Sig")
				fieldType = PdfFieldType.Signature;

			return fieldType;
		}



		internal static PdfCosDictionary BuildNode(PdfCosDictionary logID, string childWindow)
		{
            PdfCosDictionary fn = null;

            // AP (appearance dictionary)

            PdfCosDictionary appearanceDictionary = logID[PdfNames.AP] as PdfCosDictionary;

            if (appearanceDictionary != null)
            {
                PdfCosDictionary normalAppearanceDictionary = appearanceDictionary[PdfNames.N] as PdfCosDictionary;

                if (normalAppearanceDictionary != null)
                {
                    PdfCosDictionary normalAppearanceResources = normalAppearanceDictionary[PdfNames.Resources] as PdfCosDictionary;

                    if (normalAppearanceResources != null)
                    {
                        PdfCosDictionary normalAppearanceFontResources = normalAppearanceResources[PdfNames.Font] as PdfCosDictionary;

                        if (normalAppearanceFontResources != null)
                        {
                            fn = normalAppearanceFontResources[childWindow] as PdfCosDictionary;
                        }
                    }
                }
            }

            // The requested font name is tried first, then /Helv and /Helvetica, each through the
            // whole /DR chain from the field up through its parents.
            string[] fontFaces = new string[] { childWindow, "/Helv", "/Helvetica" };
            int k = 0;

            for (k = 0; k < fontFaces.Length; k++)
            {
                PdfCosDictionary fieldToProccess = logID;

                // An /N appearance font found above skips the /DR search entirely.
                if(fn == null)
                {
                    while (fieldToProccess != null)
                    {
                        PdfCosDictionary dr = fieldToProccess[PdfNames.DR] as PdfCosDictionary;

                        if (dr != null)
                        {
                            PdfCosDictionary fdr = dr[PdfNames.Font] as PdfCosDictionary;

                            if (fdr != null)
                            {
                                fn = fdr.GetKeyValueAsContainer(fontFaces[k], null);
                            }
                        }

						if (fn != null)
							break;

						fieldToProccess = fieldToProccess[PdfNames.Parent] as PdfCosDictionary;
                    }
                }

				if (fn != null)
					break;
            }

            // With nothing found in resources, common names map to standard Type1 fonts in
            // WinAnsiEncoding; any other name returns null.
            if (fn == null)
            {
                // Arial, Courier, Helvetica (standard fonts)
               
                switch(childWindow)
                {
					case "/Arial" :
					case "/ArialMT" :
					case "/Helv" :
					case "/Helvetica" :
						fn = new PdfCosDictionaryContainer();

						fn[PdfNames.Type] = PdfNames.Font;
						fn[PdfNames.Subtype] = PdfNames.Type1;
						fn[PdfNames.Encoding] = PdfNames.WinAnsiEncoding;
						fn[PdfNames.BaseFont] = PdfNames.Helvetica;

						break;

					case "/Cour":
					case "/Courier":
						fn = new PdfCosDictionaryContainer();

						fn[PdfNames.Type] = PdfNames.Font;
						fn[PdfNames.Subtype] = PdfNames.Type1;
						fn[PdfNames.Encoding] = PdfNames.WinAnsiEncoding;
						fn[PdfNames.BaseFont] = PdfNames.Courier;

						break;
				}
			}

			return fn;
		}

		internal static PdfFont OrderContext(PdfFont logID, string childWindow, Dictionary<string, object> optionsMap)
        {
            PdfFont outputDevice = logID;

            if (!string.IsNullOrEmpty(childWindow))
            {
                PdfFontType fontType = (PdfFontType)TextLayoutHelper.ClassifyScript(childWindow);

                switch (fontType)
                {
                    // Type3 fonts and an empty font type name always return the input font
                    // unchanged.
                    case PdfFontType.Type3:
                        break;

                    case PdfFontType.Type1:
                        PdfStandardFont standardFont = logID as PdfStandardFont;

                        if (standardFont != null)
                        {
                            // Faces other than Helvetica, Courier and Times-Roman fall back to the
                            // Arial face.
                            string faceName = "Arial";

                            switch (standardFont.FontFace)
                            {
                                case PdfStandardFontFace.Helvetica:
                                    faceName = "Arial";
                                    break;

                                case PdfStandardFontFace.Courier:
                                    faceName = "Courier New";
                                    break;

                                case PdfStandardFontFace.TimesRoman:
                                    faceName = "Times New Roman";
                                    break;
                            }
                            // Replacement fonts are cached in optionsMap under "Font:" plus a face
                            // name, so later fields reuse one font object per face.
                            if (optionsMap.ContainsKey("Font:" + faceName))
                            {
                                outputDevice = optionsMap["Font:" + faceName] as PdfTrueTypeFont;
                            }

                            else
                            {
                                Stream context = TrueTypeFont.FontStreamFromFamily(faceName, 0);

                                // If no font stream is found for the face, the original font is
                                // kept and nothing is cached.
                                if (context != null)
                                {
                                    outputDevice = new PdfTrueTypeFont(context, 10d, true, true);
                                    // The embeddable font is created at size 10 and then given the
                                    // original font's size.
                                    outputDevice.Size = logID.Size;
                                    context = null;

                                    optionsMap["Font:" + faceName] = outputDevice;
                                }
                            }
                        }

                        else
                        {
                            PdfTrueTypeFont trueTypeFont = logID as PdfTrueTypeFont;

                            // Only TrueType fonts for which TestPciture is true are replaced;
                            // other TrueType fonts are returned unchanged.
                            if (trueTypeFont != null && trueTypeFont.IsEmbedded)
                            {
                                if (optionsMap.ContainsKey("Font:" + trueTypeFont.Label))
                                {
                                    outputDevice = optionsMap["Font:" + trueTypeFont.Label] as PdfTrueTypeFont;
                                }

                                else
                                {
                                    outputDevice = trueTypeFont.CloneAsLocal();
                                    optionsMap["Font:" + trueTypeFont.Label] = outputDevice;
                                }
                            }
                        }

                        break;

                    case PdfFontType.TypeCIDFontType0:
                        // A font whose CloneXmlFile is a CjkEncoding is kept as it is; otherwise a
                        // cached or new EmulatorTree is used.
                        if (logID.Encoding != null && logID.Encoding is CjkEncoding)
                        {
                            outputDevice = logID;
                        }

                        else
                        {
                            if (optionsMap.ContainsKey("Font:HanyangSystemsGothicMedium"))
                                outputDevice = optionsMap["Font:HanyangSystemsGothicMedium"] as PclFontStandard;

                            else
                            {
                                // The cached font is created with the first font's size, and later
                                // reuses return that same object.
                                outputDevice = new PclFontStandard(EditorContext.firstLine, logID.Size);
                                optionsMap["Font:HanyangSystemsGothicMedium"] = outputDevice;
                            }

                        }

                        break;

                    case PdfFontType.TypeCIDFontType2:
                        if (logID.Encoding != null && logID.Encoding is CjkEncoding)
                        {
                            outputDevice = logID;
                        }

                        else
                        {
                            if (optionsMap.ContainsKey("Font:SinoTypeSongLight"))
                                outputDevice = optionsMap["Font:SinoTypeSongLight"] as PclFontStandard;

                            else
                            {
                                outputDevice = new PclFontStandard(EditorContext.syncObjectToken, logID.Size);
                                optionsMap["Font:SinoTypeSongLight"] = outputDevice;
                            }
                        }

                        break;

                    case PdfFontType.TypeCIDFontType0_Kozmin:
                        if (logID.Encoding != null && logID.Encoding is CjkEncoding)
                        {
                            outputDevice = logID;
                        }

                        else
                        {
                            if (optionsMap.ContainsKey("Font:KozMinProVIRegular"))
                                outputDevice = optionsMap["Font:KozMinProVIRegular"] as PclFontStandard;

                            else
                            {
                                outputDevice = new PclFontStandard(EditorContext.activeValues, logID.Size);
                                optionsMap["Font:KozMinProVIRegular"] = outputDevice;
                            }

                        }

                        break;
                }
            }

            return outputDevice;
        }
	}
}
