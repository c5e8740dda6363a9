/*
 * Connects a document's AcroForm dictionary to a typed field collection, and moves field data in
 * and out as FDF, XFDF or plain XML. The constructor finds the AcroForm entry in the catalog, or
 * creates an empty one. BuildTree then fills the field collection, binds each widget to the page
 * whose /Annots holds it, and clears the dirty flags across the field tree. AddFieldToForm and
 * RemoveFieldFromForm edit the /Fields and /Kids tree directly. Import looks fields up by full
 * dotted name and ignores failures on single fields. Export walks /Fields recursively into the
 * chosen format.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core.Xml;
using Mivoza.Pdf.Pcl;
using System.IO;

namespace Mivoza.Pdf.Forms
{
	public class PdfForm
	{
		/// <summary>
		/// Backs NeedsRebuild only; it is separate from the NeedAppearances property, which reads
		/// and writes the AcroForm dictionary itself.
		/// </summary>
		bool _needAppearances;
		/// <summary>
		/// Exposed through LinkedCyclicReferencesTest; in this class it is only created empty in
		/// the constructor.
		/// </summary>
		Dictionary<string, object> _linkedCyclicReferencesTest;
		/// <summary>
		/// The AcroForm dictionary; its /Fields array is the root of the field tree that every
		/// method here walks.
		/// </summary>
		PdfCosDictionary _acroFormDictionary;
		PdfFixedDocument _parentDocument;
		PdfFieldCollection _fieldCollection;
		PdfCalculatedFieldCollection _calculatedFields;

		/// <summary>
		/// When the catalog has no AcroForm dictionary, an empty one with an empty /Fields array is
		/// stored in the catalog. Later code can then assume /Fields exists.
		/// </summary>
		internal PdfForm(PdfFixedDocument parentDocument, PdfCosDictionary documentCatalog)
		{
			this._parentDocument = parentDocument;
			this._acroFormDictionary = documentCatalog[PdfNames.AcroForm] as PdfCosDictionary;

			if (_acroFormDictionary == null)
			{
				_acroFormDictionary = new PdfCosDictionaryContainer();
				_acroFormDictionary[PdfNames.Fields] = new PdfCosArray();
				documentCatalog[PdfNames.AcroForm] = _acroFormDictionary;
			}

			this._fieldCollection = new PdfFieldCollection(this);
			this._calculatedFields = new PdfCalculatedFieldCollection(this);
			_linkedCyclicReferencesTest = new Dictionary<string, object>();
		}

		internal bool NeedsRebuild
		{
			get
			{
				return _needAppearances;
			}
			set
			{
				_needAppearances = value;
			}
		}

		internal Dictionary<string, object> LinkedCyclicReferencesTest
		{
			get
			{
				return _linkedCyclicReferencesTest;
			}
			set
			{
				_linkedCyclicReferencesTest = value;
			}
		}

		internal PdfCosDictionary Root
		{
			get
			{
				return _acroFormDictionary;
			}
			set
			{
				_acroFormDictionary = value;
			}
		}

		internal PdfFixedDocument Owner
		{
			get
			{
				return _parentDocument;
			}
		}

		/// <summary>
		/// Gets the form fields collection.
		/// </summary>
		public PdfFieldCollection Fields
		{
			get
			{
				return _fieldCollection;
			}
		}

        public PdfCalculatedFieldCollection CalculatedFields
        {
            get
            {
                return _calculatedFields;
            }
        }

		/// <summary>
		/// Gets or sets the NeedAppearances flag of the form.
		/// </summary>
		public bool NeedAppearances
		{
			get
			{
				// A missing /NeedAppearances key reads as false.
				return _acroFormDictionary.GetKeyValueAsBool("/NeedAppearances", false);
			}
			set
			{
                _acroFormDictionary[PdfNames.NeedAppearances] = new PdfCosBoolean(value);
			}
		}

		/// <summary>
		/// Adds a new field's dictionaries to the form tree, or merges the field into an existing
		/// field with the same full name.
		/// </summary>
		internal void AddFieldToForm(PdfField field, string fullName)
		{
			PdfField parent;

			// The name already exists, so no dictionaries are added; each widget is moved to the
			// existing field instead.
			if (this._fieldCollection[fullName] != null)
			{
				parent = _fieldCollection[fullName];
				parent.PrintMethod();
				field.PrintMethod();

				// merge fields
				for (int i = 0; i < field.Widgets.Count; i++)
				{
					// Field is cleared before the widget joins the parent's Widgets; the parent's
					// collection is then left to take ownership.
					field.Widgets[i].Field = null;
					parent.Widgets.Add(field.Widgets[i]);
				}
			}
			// find same root
			else
			{
                // The index-0 entry is matched against top-level /Fields first, so the path runs
                // from the outermost dictionary down to the field's own.
                List<PdfCosDictionary> heritRefs = field.FieldPath;
				PdfCosArray fields = _acroFormDictionary[PdfNames.Fields] as PdfCosArray;

				PdfCosDictionary sameRootDictionary = null;
				// If the top dictionary is already in /Fields, nothing is attached.
				if (fields.IndexOf(heritRefs[0]) == -1)
				{
					// For example, path [A, B, C] in a form that already has A with kid B: A
					// matches, then B matches in A's /Kids, and C, not found in B's /Kids, gets
					// /Parent B and is added there.
					for (int i = 0; i < heritRefs.Count; i++)
					{
						bool found = false;
						string fieldName = heritRefs[i].GetKeyValueAsString("/T", "");
						for (int j = 0; j < fields.Length; j++)
						{
							PdfCosDictionary parentField =  fields[j]  as PdfCosDictionary;
							string parentFieldName = parentField.GetKeyValueAsString("/T", "");

							if (parentFieldName == fieldName)
							{
								found = true;
								sameRootDictionary = parentField;
								// Matching goes on in the matched node's /Kids, so each level is
								// compared only with the children of the level above.
								fields = sameRootDictionary[PdfNames.Kids] as PdfCosArray;
								break;
							}
						}
						if (found)
						{
							// Every level of the path matched an existing node, so the new
							// dictionary's kids are moved under the matching node and re-parented.
							if (i + 1 == heritRefs.Count)
							{
								FieldDictionaryHelper.ShowTemplate(sameRootDictionary);
								FieldDictionaryHelper.ShowTemplate(heritRefs[i]);
								PdfCosArray fieldKids = sameRootDictionary[PdfNames.Kids] as PdfCosArray;
								PdfCosArray addedKids = heritRefs[i][PdfNames.Kids] as PdfCosArray;

								for (int c = 0; c < addedKids.Length; c++)
								{
									PdfCosDictionary kid = addedKids[c] as PdfCosDictionary;
									fieldKids.Add(kid);
									kid[PdfNames.Parent] = sameRootDictionary;
								}
							}
						}
						else
						{
							// At the first level with no match, this dictionary and its subtree
							// are attached, with /Parent set to the last match, or null at top
							// level.
							if (sameRootDictionary != null)
							{
								heritRefs[i][PdfNames.Parent] = sameRootDictionary;
							}
							else
							{
								heritRefs[i][PdfNames.Parent] = null;
							}
							fields.Add(heritRefs[i]);
							// Stops after attaching, because the deeper path entries hang below
							// this dictionary already.
							break;
						}
					}
				}
			}
		}

		/// <summary>
		/// Detaches the field's dictionary from its parent and climbs while each parent is left
		/// with no kids. The highest emptied node is taken out of /Fields.
		/// </summary>
		internal void RemoveFieldFromForm(PdfField field)
		{
			PdfCosDictionary previousRef = field.FieldDictionary;
			PdfCosDictionary refParent = previousRef[PdfNames.Parent] as PdfCosDictionary;

			// For example, if C's parent B has only C as a kid and B's parent A has other kids, C
			// leaves B's /Kids, B leaves A's /Kids, and then the loop stops.
			while (refParent != null)
			{
				PdfCosArray refKids = refParent[PdfNames.Kids] as PdfCosArray;

				// A parent without /Kids ends the climb, for example the AcroForm dictionary that
				// BuildTree sets as /Parent of top-level fields. The current node is then removed
				// from /Fields below.
				if (refKids == null)
				{
					break;
				}
				// remove child ref
				previousRef[PdfNames.Parent] = null;
				refKids.Remove(previousRef);

				// The parent still has other children, so it stays, and previousRef is nulled so
				// /Fields is left alone.
				if (refKids.Length > 0)
				{
					// do not propagate up
					previousRef = null;
					break;
				}
				// remove parent
				previousRef = refParent;
				refParent = previousRef[PdfNames.Parent] as PdfCosDictionary;
			}
			// remove top parent
			if (previousRef != null)
			{
				// Reached when the climb ran out of parents, or met a parent without /Kids.
				PdfCosArray fields = _acroFormDictionary[PdfNames.Fields] as PdfCosArray;
				fields.Remove(previousRef);
			}

		}

		/// <summary>
		/// Rebuilds the in-memory field collection from /Fields. It should run again whenever the
		/// dictionary tree changes outside AddFieldToForm and RemoveFieldFromForm.
		/// </summary>
		internal void BuildTree()
		{
			if (_acroFormDictionary == null)
			{
				return;
			}

			_fieldCollection.Clear();

			PdfCosArray fields = _acroFormDictionary[PdfNames.Fields] as PdfCosArray;
			if (fields != null)
			{
				for (int i = 0; i < fields.Length; i++)
				{
					PdfCosDictionary field =  fields[i]  as PdfCosDictionary;
					// Top-level fields with no /Parent get the AcroForm dictionary as parent,
					// without being marked dirty, so RemoveFieldFromForm can climb to it.
					if (field != null && field[PdfNames.Parent] == null)
					{
						field[PdfNames.Parent] = _acroFormDictionary;
						field.IsDirty = false;
					}
				}
			}

			if (fields != null)
			{
				// FieldDictionaryHelper.QuoteOptions fills _fieldCollection from the field tree.
				FieldDictionaryHelper.QuoteOptions(fields, _fieldCollection);
			}

			for (int i = 0; i < _fieldCollection.Count; i++)
			{
				PdfField field = _fieldCollection[i];
				field.Form = this;
				for (int j = 0; j < field.Widgets.Count; j++)
				{
					int pidx = -1;
					// Each widget is found by a linear scan of every page's /Annots, so the cost
					// grows with pages times widgets; a widget on no page keeps its Page unset.
					for (int k = 0; k < _parentDocument.Pages.Count; k++)
					{
						PdfCosDictionary pageDic = _parentDocument.Pages[k].ContentStreamContainer;
						PdfCosArray annots = pageDic[PdfNames.Annots] as PdfCosArray;
						if (annots != null && annots.IndexOf(field.Widgets[j].CosDict) != -1)
						{
							pidx = k;
							break;
						}
					}
					if (pidx >= 0)
					{
						_parentDocument.Pages[pidx].Fields.CleanWindow(field);
						field.Widgets[j].Page = _parentDocument.Pages[pidx];
					}
				}
			}

			fields = _acroFormDictionary[PdfNames.Fields] as PdfCosArray;
			Dictionary<PdfCosDictionary, bool> tempFormRefs = new Dictionary<PdfCosDictionary, bool>();
			if (fields != null)
			{
				// Passing false clears the dirty flags across the whole field tree, including
				// appearance dictionaries, after the rebuild.
				CreateCyclicReferences(fields, false, tempFormRefs);
			}
		}

		/// <summary>
		/// Replaces the AcroForm dictionary with an empty one holding an empty /Fields array, and
		/// clears the collection; the new dictionary is stored in the trailer dictionary.
		/// </summary>
		internal void ClearForm()
		{
			_fieldCollection.Clear();
			_acroFormDictionary = new PdfCosDictionaryContainer();
			_acroFormDictionary[PdfNames.Fields] = new PdfCosArray();
			_parentDocument.PdfFile.TrailerDictionary[PdfNames.AcroForm] = _acroFormDictionary;
		}

		/// <summary>
		/// Sets the dirty state to withPath on every field dictionary reachable through /Kids, on
		/// its /AP dictionary and on the /AP /N dictionary.
		/// </summary>
		internal void CreateCyclicReferences(PdfCosArray fields, bool withPath, Dictionary<PdfCosDictionary, bool> tempFormRefs)
		{
			for (int i = 0; i < fields.Length; i++)
			{
				PdfCosDictionary field =  fields[i]  as PdfCosDictionary;
				// tempFormRefs records each visited dictionary, so a dictionary reached twice, or
				// through a /Kids cycle, is handled once and the recursion ends.
				if (field != null && !tempFormRefs.ContainsKey(field))
				{
					field.IsDirty = withPath;
					tempFormRefs[field] = true;
					PdfCosArray kids = field[PdfNames.Kids] as PdfCosArray;
					if (kids != null)
					{
						CreateCyclicReferences(kids, withPath, tempFormRefs);
					}

					PdfCosDictionary ap = field[PdfNames.AP] as PdfCosDictionary;
					if (ap != null)
					{
						ap.SetDirty(withPath);

						PdfCosDictionary appearanceDictionary = ap[PdfNames.N] as PdfCosDictionary;

						if (appearanceDictionary != null)
						{
							appearanceDictionary.IsDirty = withPath;
							appearanceDictionary.SetDirty(withPath);
						}
					}
				}
			}
		}

		/// <summary>
		/// Imports form fields data
		/// </summary>
		/// <param name="stream">Stream with form data to import.</param>
		/// <param name="dataFormat">Form data format.</param>
		public void ImportData(Stream stream, PdfFormDataFormat dataFormat)
		{
			// Each format is checked on its own; a value matching none of the three reads nothing
			// and returns without error.
			if (dataFormat == PdfFormDataFormat.FDF)
			{
				FDFDataDOM fdf = FDFDataDOM.Load(stream);
				ImportFormData(fdf);
			}

			if (dataFormat == PdfFormDataFormat.XFDF)
			{
				XfdfDocument xfdf = XfdfDocument.Load(stream);
				ImportFormData(xfdf);
			}

			if (dataFormat == PdfFormDataFormat.XML)
			{
				FormDataFromXml(stream);
			}
		}

		internal void ImportFormData(FDFDataDOM fdf)
		{
			for (int i = 0; i < fdf.Fields.Count; i++)
			{
				FDFFieldNode fdfField = fdf.Fields[i];

				PdfField field = _fieldCollection[fdfField.Name];

				if (field != null)
				{
					// A failure on one field is swallowed, so the remaining fields are still
					// imported.
					try
					{
						field.ApplyFieldDetail(fdfField);
					}
					catch
					{
						// incorrect field name or field value
					}
				}
			}
		}

		internal void ImportFormData(XfdfDocument xfdf)
		{
			XfdfFieldCollection fields = xfdf.Fields;

			if (fields != null)
			{
				for (int i = 0; i < fields.Count; i++)
				{
					PdfField field = _fieldCollection[fields[i].Name];

					if (field != null)
					{
						try
						{
							field.ApplyFieldData(fields[i]);
						}
						catch
						{
							// incorrect field name or field value
						}
					}
				}
			}
		}

		/// <summary>
		/// Imports form fields data from an XML document
		/// </summary>
		/// <param name="stream">XML stream with form data to import.</param>
		private void FormDataFromXml(Stream stream)
		{
			XmlDocument xmlDocument = new XmlDocument();

			xmlDocument.Load(stream);
			// The root element must be named fields; anything else throws ArgumentException before
			// any field changes.
			if (xmlDocument.Root.Name.Value != "fields")
			{
				throw new ArgumentException("The XML form data stream is not valid");
			}

			FormDataFromXmlNode(xmlDocument.Root.ChildNodes);
		}

		/// <summary>
		/// Imports form fields data recursively.
		/// </summary>
		/// <param name="xmlNodes">List of XML nodes to process.</param>
		private void FormDataFromXmlNode(List<XmlNode> xmlNodes)
		{
			// Each node's content goes to the field named by the chain of its ancestor elements
			// below the root, outermost first and joined with dots; then its children are
			// processed the same way.
			XmlName xfdfOriginalName = new XmlName("xfdf:original");

			for (int i = 0; i < xmlNodes.Count; i++)
			{
				string fieldValue = xmlNodes[i].Content;
				XmlNode parentNode = xmlNodes[i].ParentNode;
				string name = "";

				// For example, a node whose parent elements are b, then a, then fields gets the
				// name "a.b".
				while (parentNode.Name.Value != "fields")
				{
					if (name.Length > 0)
					{
						name = "." + name;
					}

					string originalName;
					// A non-empty xfdf:original attribute replaces the element name; FdfToXml
					// writes it for names that start with a digit.
					if (parentNode.Attributes.TryGetValue(xfdfOriginalName, out originalName) && originalName != "")
					{
						name = originalName + name;
					}
					else
					{
						name = parentNode.Name.Value + name;
					}

					parentNode = parentNode.ParentNode;
				}

				PdfField field = _fieldCollection[name];

				if (field != null)
				{
					try
					{
						field.ApplyFieldValue(fieldValue);
					}
					catch
					{
						// incorrect field name or field value
					}
				}

				if (xmlNodes[i].ChildNodes != null)
				{
					FormDataFromXmlNode(xmlNodes[i].ChildNodes);
				}
			}
		}

		/// <summary>
		/// Export form data in FDF, XML or XFDF format.
		/// </summary>
		/// <param name="stream">The output stream</param>
		/// <param name="format">form data format of output data</param>
		/// <param name="pdfFileName">PDF file name</param>
		public void ExportData(Stream stream, PdfFormDataFormat format, string pdfFileName)
		{
			// As with import, the three format checks are independent, and an unmatched format
			// writes nothing.
			if (format == PdfFormDataFormat.FDF)
			{
				WriteToFdf(stream, pdfFileName);
			}

			if (format == PdfFormDataFormat.XFDF)
			{
				WriteToXfdf(stream, pdfFileName);
			}

			if (format == PdfFormDataFormat.XML)
			{
				FormDataToXml(stream);
			}
		}

		private void WriteToFdf(Stream stream, string pdfFileName)
		{
			// A save context other than 0 (a new object's own context), so the catalog is numbered
			// and written; the offsets array holds object 1.
			SaveContext writer = new SaveContext(1, stream, new PdfNoSecurityHandler(), false);
			writer.ResizeObjectOffsets(1L);
			PdfSyntaxWriter.WriteText(stream, "%FDF-1.2\n");

			PdfCosDictionaryContainer container = new PdfCosDictionaryContainer();
			container.SetObjectNumber(writer, 1L);

			PdfCosDictionary fdfDocument = new PdfCosDictionary();
			// /F holds the given PDF file name; /ID holds the document ID as hex raw text, once as
			// original and once as modified.
			fdfDocument[PdfNames.F] = new PdfCosString(pdfFileName);

			PdfCosArray fileId = new PdfCosArray();
			RawText fId = new RawText(PdfStringHelper.ToHexString(_parentDocument.ID));
			fileId.Add(fId);
			fileId.Add(fId);

			fdfDocument[PdfNames.ID] = fileId;
			PdfCosArray fields = new PdfCosArray();
			fdfDocument[PdfNames.Fields] = fields;
			container[PdfNames.FDF] = fdfDocument;

			PdfCosArray docFields = _acroFormDictionary[PdfNames.Fields] as PdfCosArray;

			if (docFields != null)
			{
				for (int i = 0; i < docFields.Length; i++)
				{
					PdfCosDictionary docfield =  docFields[i]  as PdfCosDictionary;
					FormDataToFdf(fields, docfield);
				}
			}
			container.Save(writer, 1L);
			// The trailer points /Root at object 1, the catalog written just above.
			PdfSyntaxWriter.WriteText(stream, "trailer\n<</Root 1 0 R>>\n");
			stream.Flush();
		}

		private void FormDataToFdf(PdfCosArray fields, PdfCosDictionary field)
		{
			// Copies /T, /V and /Kids recursively. A dictionary without /T is skipped together
			// with its whole subtree.
			PdfCosObject name = field[PdfNames.T];

			if (name != null)
			{
				PdfCosDictionary fdfField = new PdfCosDictionary();
				fdfField[PdfNames.T] = name;

				PdfCosArray kids = field[PdfNames.Kids] as PdfCosArray;

				if (kids != null)
				{
					PdfCosArray fdfFieldKids = new PdfCosArray();
					fdfField[PdfNames.Kids] = fdfFieldKids;
					for (int i = 0; i < kids.Length; i++)
					{
						PdfCosDictionary kid =  kids[i]  as PdfCosDictionary;
						FormDataToFdf(fdfFieldKids, kid);
					}
				}
				if (field[PdfNames.V] != null)
				{
					fdfField[PdfNames.V] = field[PdfNames.V];
				}

				fields.Add(fdfField);
			}
		}

		private void WriteToXfdf(Stream stream, string pdfFileName)
		{
			System.Xml.XmlWriterSettings settings = new System.Xml.XmlWriterSettings();
			settings.Encoding = Encoding.UTF8;
			System.Xml.XmlWriter writer = System.Xml.XmlWriter.Create(stream, settings);

			writer.WriteStartDocument();

			// write <xfdf> 
			writer.WriteStartElement("xfdf", "http://ns.adobe.com/xfdf/");

			//write file name
			writer.WriteStartElement("f");
			writer.WriteAttributeString("href", pdfFileName);
			writer.WriteEndElement();

			// write file ID
			writer.WriteStartElement("ids");

			string fileId = PdfStringHelper.ToHexString(_parentDocument.ID);
			// The first and last characters of the hex text are dropped before it is used for both
			// the original and modified ids.
			fileId = fileId.Substring(1, fileId.Length - 2);
			writer.WriteAttributeString("original", fileId);
			writer.WriteAttributeString("modified", fileId);
			writer.WriteEndElement();

			// write fields
			writer.WriteStartElement("fields");

			PdfCosArray fields = _acroFormDictionary[PdfNames.Fields] as PdfCosArray;

			if (fields != null)
			{
				for (int i = 0; i < fields.Length; i++)
				{
					PdfCosDictionary field =  fields[i]  as PdfCosDictionary;
					FdfToXfdf(writer, field);
				}
			}

			writer.WriteEndElement();
			writer.WriteEndElement();

			writer.Flush();
		}

		private void FdfToXfdf(System.Xml.XmlWriter writer, PdfCosDictionary field)
		{
			// Writes a nested field element for a node with a name or kids; kids come first, then
			// the value.
			string fieldName = field.GetKeyValueAsString("/T", "");
			string fieldValue = field.GetKeyValueAsString("/V", "");
			PdfCosArray kids = field[PdfNames.Kids] as PdfCosArray;

			// A node with kids but no /T still gets an element, with an empty name attribute, so
			// its children stay nested.
			if (fieldName != "" || kids != null)
			{
				// write field
				writer.WriteStartElement("field");
				writer.WriteAttributeString("name", fieldName);

				if (kids != null)
				{
					for (int i = 0; i < kids.Length; i++)
					{
						PdfCosDictionary kid =  kids[i]  as PdfCosDictionary;
						FdfToXfdf(writer, kid);
					}
				}

				// write value
				if (fieldValue != "")
				{
					writer.WriteStartElement("value");
					// A value starting with a slash is a name object; the slash is dropped and the
					// rest is passed through PdfSyntax.UnescapeName before being written.
					if (fieldValue.StartsWith("/"))
					{
						fieldValue = fieldValue.Substring(1);
						fieldValue = PdfSyntax.UnescapeName(fieldValue);
					}
					writer.WriteString(fieldValue);
					writer.WriteEndElement();
				}

				writer.WriteEndElement();
			}
		}

		private void FormDataToXml(Stream stream)
		{
			System.Xml.XmlWriterSettings settings = new System.Xml.XmlWriterSettings();
			settings.Encoding = Encoding.UTF8;
			System.Xml.XmlWriter writer = System.Xml.XmlWriter.Create(stream, settings);

			writer.WriteStartDocument();
			writer.WriteStartElement("fields");

			PdfCosArray fields = _acroFormDictionary[PdfNames.Fields] as PdfCosArray;
			if (fields != null)
			{
				for (int i = 0; i < fields.Length; i++)
				{
					PdfCosDictionary field =  fields[i]  as PdfCosDictionary;
					FdfToXml(writer, field);
				}
			}

			writer.WriteEndElement();

			writer.Flush();
		}

		private void FdfToXml(System.Xml.XmlWriter writer, PdfCosDictionary field)
		{
			// Element names come from field names, while values go in as element text; a node
			// without /T is skipped with its kids.
			string fieldName = field.GetKeyValueAsString("/T", "");

			string fieldValue = field.GetKeyValueAsString("/V", "");
			PdfCosArray kids = field[PdfNames.Kids] as PdfCosArray;

			if (fieldName != "")
			{
				// write field
				if (char.IsDigit(fieldName[0]))
				{
					// Names that start with a digit go into a generic field element with an
					// xfdf:original attribute, and FormDataFromXmlNode reads that name back on
					// import.
					writer.WriteStartElement("field");
					writer.WriteAttributeString("xfdf", "original", "http://ns.adobe.com/xfdf/", fieldName);
				}
				else
				{
					writer.WriteStartElement(fieldName);
				}
				if (kids != null)
				{
					for (int i = 0; i < kids.Length; i++)
					{
						PdfCosDictionary kid =  kids[i]  as PdfCosDictionary;
						FdfToXml(writer, kid);
					}
				}

				// write value
				if (fieldValue != "")
				{
					if (fieldValue.StartsWith("/"))
					{
						fieldValue = fieldValue.Substring(1);
						fieldValue = PdfSyntax.UnescapeName(fieldValue);
					}
					writer.WriteString(fieldValue);
				}

				writer.WriteEndElement();
			}
		}

		/// <summary>
		/// Flatten all form fields.
		/// </summary>
		public void FlattenFields()
		{
			// Every page runs CloneMenu first, and then ClearForm leaves the form with an empty
			// /Fields array.
			for (int i = 0; i < _parentDocument.Pages.Count; i++)
			{
				_parentDocument.Pages[i].CloneMenu();
			}
			ClearForm();
		}

		/// <summary>
		/// Flatten field. Flattening the field causes it to be removed from form. The appearance of the field remains unchanged.
		/// </summary>
		/// <param name="field">Field to flatten.</param>
		public void FlattenField(PdfField field)
		{
			// Widgets are visited from the end, so indices stay valid if Flatten removes the
			// widget from the collection.
			for (int i = field.Widgets.Count - 1; i >= 0; i--)
			{
				field.Widgets[i].Flatten();
			}
		}
	}
}
