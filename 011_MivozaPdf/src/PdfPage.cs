using System;
using System.Collections.Generic;
using Mivoza.Pdf.Annotations;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Core.Exceptions;
using Mivoza.Pdf.Forms;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Graphics.OptionalContent;
using Mivoza.Pdf.Pcl;
using Mivoza.Pdf.Spatial;

namespace Mivoza.Pdf
{
	/// <summary>
	///		Represents PDF page.
	/// </summary>
	public class PdfPage : PdfContentStreamContainer
	{
		private bool m_ResourcesDictionaryCreated;
		private PdfFixedDocument m_Document;
		private PdfAnnotationCollection m_AnnotationCollection;
		private PdfFieldCollection m_FieldCollection;
		private PdfPageGraphics m_PageGraphics;
		private PdfPageGraphics m_PageContentGraphics;
		private PdfPageGraphics m_PageExistingContent;
		private PdfStandardRectangle m_MediaBox;
		private PdfStandardRectangle m_CropBox;
		private PdfStandardRectangle m_ArtBox;
		private PdfStandardRectangle m_TrimBox;
		private PdfStandardRectangle m_BleedBox;
		private PdfViewportCollection m_Viewports;
		private PdfOptionalContentGroupCollection m_OptionalContentGroups;

		#region Constructors and destructor

		// Constructs PdfPage object.
		internal PdfPage(PdfCosDictionaryContainer pageDictionary, bool addPageContent, bool addAnnotations, bool addFields)
			: base(pageDictionary)
		{
			CopyBoxes(ContentStreamContainer);

			if (addPageContent)
			{
				ConnectPackage();
			}

			if (addAnnotations)
			{
				m_AnnotationCollection = new PdfAnnotationCollection(this);
			}

			if (addFields)
			{
				m_FieldCollection = new PdfFieldCollection(null);
				m_FieldCollection.DisconnectEditor = this;
			}

			PdfCosArray viewports = pageDictionary[PdfNames.VP] as PdfCosArray;

			if (viewports != null)
			{
				m_Viewports = new PdfViewportCollection(viewports);
			}

			m_OptionalContentGroups = new PdfOptionalContentGroupCollection();
		}

		/// <summary>
		///		Constructs PDF Page object.
		/// </summary>
		public PdfPage()
			: base(new PdfCosDictionaryContainer())
		{
			m_PageExistingContent = new PdfPageGraphics(this);

			ContentStreamContainer[PdfNames.Type] = PdfNames.Page;
			ContentStreamContainer[PdfNames.Resources] = new PdfCosDictionary();
			PdfCosArray contents = new PdfCosArray();
			ContentStreamContainer[PdfNames.Contents] = contents;

			contents.Add(m_PageExistingContent.BeginContent);
			contents.Add(m_PageExistingContent.ContentStream);
			contents.Add(m_PageExistingContent.EndContent);

			MediaBox = new PdfStandardRectangle(0.0d, 0.0d, 612.0d, 792.0d);
			m_PageExistingContent.SetToPage(m_CropBox != null ? m_CropBox : m_MediaBox);
			m_PageGraphics = m_PageExistingContent;

			m_AnnotationCollection = new PdfAnnotationCollection(this);
			m_FieldCollection = new PdfFieldCollection(null);
			m_FieldCollection.DisconnectEditor = this;
			m_OptionalContentGroups = new PdfOptionalContentGroupCollection();
		}

		#endregion

		#region Internal properties

		/// <summary>
		/// True while the page graphics draw into a graphics group.
		/// </summary>
		internal bool InGraphicsGroup { get; set; }

		internal bool SortWindow
		{
			get
			{
				return m_ResourcesDictionaryCreated;
			}
			set
			{
				m_ResourcesDictionaryCreated = value;
			}
		}

		#endregion

		#region Internal methods

		// Copies page boxes.
		private void CopyBoxes(PdfCosDictionaryContainer pagedict)
		{
			// MediaBox and CropBox must have exactly 4 elements or loading fails. A missing
			// MediaBox gets a default of 612 x 792.
			PdfCosArray box = PageHelper.GetInherited(pagedict, PdfNames.MediaBox) as PdfCosArray;

			if (box != null)
			{
				if (box.Length == 4)
				{
					m_MediaBox = new PdfStandardRectangle(box);
				}
				else
				{
					throw new PdfInvalidDataException("Invalid page definition. MediaBox array has not 4 elements.");
				}
			}
			else
			{
				// The property setter is used so that the default is also written into the page
				// dictionary.
				MediaBox = new PdfStandardRectangle(0.0d, 0.0d, 612.0d, 792.0d);
			}

			PdfCosArray cropbox = PageHelper.GetInherited(pagedict, PdfNames.CropBox) as PdfCosArray;

			if (cropbox != null)
			{
				if (cropbox.Length == 4)
				{
					m_CropBox = new PdfStandardRectangle(cropbox);
				}
				else
				{
					throw new PdfInvalidDataException("Invalid page definition. CropBox array has not 4 elements.");
				}
			}

			PdfCosArray artbox = PageHelper.GetInherited(pagedict, PdfNames.ArtBox) as PdfCosArray;

			// Art, trim and bleed boxes of the wrong length are ignored rather than rejected.
			if (artbox != null && artbox.Length == 4)
			{
				m_ArtBox = new PdfStandardRectangle(artbox);
			}

			PdfCosArray trimbox = PageHelper.GetInherited(pagedict, PdfNames.TrimBox) as PdfCosArray;

			if (trimbox != null && trimbox.Length == 4)
			{
				m_TrimBox = new PdfStandardRectangle(trimbox);
			}

			PdfCosArray bleedbox = PageHelper.GetInherited(pagedict, PdfNames.BleedBox) as PdfCosArray;

			if (bleedbox != null && bleedbox.Length == 4)
			{
				m_BleedBox = new PdfStandardRectangle(bleedbox);
			}
		}

		// Loads configurations states.
		internal void ReduceClient(PdfCosDictionary ocdict)
		{
			PdfCosArray on = null;
			PdfCosArray off = null;
			PdfCosArray locked = null;

			// Either argument may be absent. With no default configuration, every group falls to
			// the "no ON array" branch below.
			if (ocdict != null)
			{
				PdfCosDictionary d = ocdict[PdfNames.D] as PdfCosDictionary;

				if (d != null)
				{
					on = d[PdfNames.ON] as PdfCosArray;
					off = d[PdfNames.OFF] as PdfCosArray;
					locked = d[PdfNames.Locked] as PdfCosArray;
				}
			}

			PdfCosDictionary resources = ContentStreamContainer[PdfNames.Resources] as PdfCosDictionary;

			if (resources != null)
			{
				PdfCosDictionary properties = resources[PdfNames.Properties] as PdfCosDictionary;

				if (properties != null)
				{
					// Change notification is held off while groups are loaded from the file. It is
					// switched back on once all groups are added.
					m_OptionalContentGroups.AllowChanges = true;
					string[] propKeys = properties.Keys;

					foreach (string key in propKeys)
					{
						PdfCosDictionaryContainer dict = properties[key] as PdfCosDictionaryContainer;

						if (dict != null)
						{
							string type = dict.GetKeyValueAsString(PdfNames.Type, "");

							if (type == "/OCG")
							{
								PdfOptionalContentGroup oc = new PdfOptionalContentGroup(dict);
								m_OptionalContentGroups.Add(oc);

								// Group states are matched by the original object number of the
								// group's dictionary against the references listed in the
								// configuration arrays.
								if (on != null)
								{
									for (int i = 0; i < on.Length; i++)
									{
										PdfCosIndirectReference iref = on[i] as PdfCosIndirectReference;

										if (iref != null)
										{
											if (iref.RefValue == dict.OriginalObjectNumber)
											{
												oc.DefaultState = PdfOptionalContentGroupDefaultState.On;
											}
										}
									}
								}
								else
								{
									// Without an ON array, every group defaults to On.
									oc.DefaultState = PdfOptionalContentGroupDefaultState.On;
								}

								// OFF is applied after ON, so a group listed in both ends up Off.
								if (off != null)
								{
									for (int i = 0; i < off.Length; i++)
									{
										PdfCosIndirectReference iref = off[i] as PdfCosIndirectReference;

										if (iref != null)
										{
											if (iref.RefValue == dict.OriginalObjectNumber)
											{
												oc.DefaultState = PdfOptionalContentGroupDefaultState.Off;
											}
										}
									}
								}

								if (locked != null)
								{
									for (int i = 0; i < locked.Length; i++)
									{
										PdfCosIndirectReference iref = locked[i] as PdfCosIndirectReference;

										if (iref != null)
										{
											if (iref.RefValue == dict.OriginalObjectNumber)
											{
												oc.Locked = true;
											}
										}
									}
								}
							}
						}
					}

					m_OptionalContentGroups.AllowChanges = false;
				}
			}
		}

		// The page's /Contents as an array: a single stream or reference is wrapped in one, and a page
		// without contents gets an empty one.
		private PdfCosArray ContentsArray()
		{
			PdfCosArray pageContents = null;

			if (ContentStreamContainer[PdfNames.Contents] == null)
			{
				pageContents = new PdfCosArray();
				ContentStreamContainer[PdfNames.Contents] = pageContents;
			}
			else
			{
				pageContents = ContentStreamContainer[PdfNames.Contents] as PdfCosArray;
			}

			if (pageContents == null)
			{
				pageContents = new PdfCosArray();

				PdfCosStream co = ContentStreamContainer[PdfNames.Contents] as PdfCosStream;

				if (co != null)
				{
					pageContents.Add(co);
				}
				else
				{
					PdfCosIndirectReference ir = ContentStreamContainer[PdfNames.Contents] as PdfCosIndirectReference;

					if (ir != null)
					{
						pageContents.Add(ir);
					}
				}

				ContentStreamContainer[PdfNames.Contents] = pageContents;
			}

			return pageContents;
		}

		// Creates dependencies for adding page content,
		internal void ConnectPackage()
		{
			PdfCosArray pageContents = ContentsArray();

			m_PageContentGraphics = new PdfPageGraphics(this);
			m_PageExistingContent = new PdfPageGraphics(this);

			// Clearing the tracked colour spaces means the first colour operator on this layer is
			// always written. The state restored by " Q" gives no knowledge of the current colour
			// space.
			m_PageExistingContent.CurrentGraphicsState.StrokeColorSpace = null;
			m_PageExistingContent.CurrentGraphicsState.FillColorSpace = null;

			// insert hook stream at the begining of contents array
			PdfCosStream hook = new PdfCosStream();
			hook["/MIVOZA.Pdf:Type"] = new PdfCosName("/PageEnvelope");
			hook.InternalStream = new PdfBlockStream();
			PdfSyntaxWriter.WriteText(hook.InternalStream, " q\n");
			// The opening " q" stream goes in before the content-layer streams are placed at
			// indices 0 to 2. Those streams end up ahead of it and so sit outside the saved
			// graphics state.
			pageContents.Insert(0, hook);

			// add hook stream at the end of contents array
			PdfCosStream unhook = new PdfCosStream();
			unhook.InternalStream = new PdfBlockStream();
			PdfSyntaxWriter.WriteText(unhook.InternalStream, " Q\n");
			// The closing " Q" restores the state saved by the hook. The existing-content streams
			// added after it therefore start from the default graphics state, whatever the
			// original content left changed.
			pageContents.Add(unhook);

			// insert content layer graphics objects at the begining of contents array
			pageContents.Insert(0, m_PageContentGraphics.BeginContent);
			pageContents.Insert(1, m_PageContentGraphics.ContentStream);
			pageContents.Insert(2, m_PageContentGraphics.EndContent);

			// add existing content layer graphics objects at the end of contents array
			pageContents.Add(m_PageExistingContent.BeginContent);
			pageContents.Add(m_PageExistingContent.ContentStream);
			pageContents.Add(m_PageExistingContent.EndContent);

			m_PageContentGraphics.SetToPage(m_CropBox != null ? m_CropBox : m_MediaBox);
			m_PageExistingContent.SetToPage(m_CropBox != null ? m_CropBox : m_MediaBox);
			// New drawing goes over the existing content by default. SetGraphicsPosition can
			// switch it to the layer under the original content.
			m_PageGraphics = m_PageExistingContent;
		}

		// Process page annotations.
		internal void LoadPane()
		{
			PdfCosArray annots = ContentStreamContainer[PdfNames.Annots] as PdfCosArray;

			if (annots == null)
			{
				return;
			}

			for (int i = 0; i < annots.Length; i++)
			{
				PdfAnnotation annot = null;

				PdfCosDictionary adict = annots[i] as PdfCosDictionary;

				if (adict != null)
				{
					// Each annotation's /P entry is pointed back at this page dictionary.
					adict[PdfNames.P] = ContentStreamContainer;

					string subtype = adict.GetKeyValueAsString("/Subtype", "");

					if (subtype == "/Widget")
					{
						// Widgets are first resolved through the field collection. Any annotation
						// that yields no field annotation is built as a generic annotation.
						annot = m_FieldCollection.OrderContext(adict);
					}

					if (annot == null)
					{
						annot = PdfAnnotation.CreateAnnotation(adict);
					}

					m_AnnotationCollection.Add(annot);

					adict.IsDirty = false;
				}
			}
		}

		// Process page form widgets.
		internal void PrintToolbar()
		{
			for (int i = 0; i < m_AnnotationCollection.Count; i++)
			{
				string subtype = m_AnnotationCollection[i].CosDict.GetKeyValueAsString("/Subtype", "");

				if (subtype == "/Widget")
				{
					// Each widget that resolves to a field dictionary is swapped, in place, for
					// the first widget of the field built from it.
					PdfCosDictionary widgetDict = FieldDictionaryHelper.DisconnectEditor(m_AnnotationCollection[i].CosDict);

					if (widgetDict != null)
					{
						PdfField field = FieldDictionaryHelper.CleanWindow(widgetDict, true);

						m_AnnotationCollection[i] = field.Widgets[0];
						m_FieldCollection.Add(field);
					}
				}
			}
		}

		// Copies field widget graphic to page contents
		internal void CloneMenu()
		{
			PdfCosStream fwLayer = null;
			bool appendToContents = true;

			if (ContentStreamContainer != null)
			{
				PdfCosArray pageContents = ContentStreamContainer[PdfNames.Contents] as PdfCosArray;
				int x;

				// Check if field widget layer stream already exists
				for (x = 0; pageContents != null && x < pageContents.Length; x++)
				{
					PdfCosStream ps = pageContents[x] as PdfCosStream;

					if (ps != null && ps.GetKeyValueAsString("/XFPdf:Type", "") == "/FormFieldsLayer")
					{
						fwLayer = ps;
						appendToContents = false;
					}
				}

				if (fwLayer == null)
				{
					fwLayer = new PdfCosStream();
					fwLayer["/XFPdf:Type"] = new PdfCosName("/FormFieldsLayer");

					fwLayer.InternalStream = new PdfBlockStream();
				}

				bool draw = false;

				// Check if widget must be drawn on layer stream
				x = 0;
				// The index only advances when nothing was removed, because Remove shifts the
				// following items down.
				while (x < m_AnnotationCollection.Count)
				{
					PdfFieldWidget widget = m_AnnotationCollection[x] as PdfFieldWidget;

					if (widget != null)
					{
						// Hidden widgets are still removed from the annotation collection, but
						// they are not painted into the layer.
						if (widget.Visibility == PdfFieldWidgetVisibility.Visible || widget.Visibility == PdfFieldWidgetVisibility.VisibleNonPrintable)
						{
							widget.CopyView(fwLayer.InternalStream);
							draw = true;
						}

						m_AnnotationCollection.Remove(widget);
					}
					else
					{
						x++;
					}
				}

				m_FieldCollection.Clear();

				// Back to checking if field widget layer stream already exists
				// Append field widget layer stream to just existing page contents if needed
				// if the page already had field widget layer, above code avoided
				// appending one more and it has updated only the previous one.
				if (draw)
				{
					if (appendToContents)
					{
						if (pageContents == null)
						{
							pageContents = ContentsArray();
						}

						pageContents.Add(fwLayer);
					}
				}
			}
		}

		// Embeds the font programs still pending in the page's resources and in its annotations' appearances.
		internal void CopyPackage()
		{
			PdfCosDictionary resources = ContentStreamContainer[PdfNames.Resources] as PdfCosDictionary;

			if (resources != null)
			{
				PageHelper.EmbedFontSubsets(resources);
			}

			if (m_AnnotationCollection != null)
			{
				for (int i = 0; i < m_AnnotationCollection.Count; i++)
				{
					m_AnnotationCollection[i].CleanField();
				}
			}
		}

		// Writes Q operator as the last operator on rendering operators stream. 
		internal override void ResetPdfCoordinateSystem()
		{
			ContentStreamBuilder.RestoreGraphicsState(m_PageGraphics.ContentStream.InternalStream);
		}

		// Writes page matrix on rendering operators stream
		internal override void RestoreVisualCoordinateSystem()
		{
			ContentStreamBuilder.SaveGraphicsState(m_PageGraphics.ContentStream.InternalStream);
			PdfStandardRectangle box = m_CropBox != null ? m_CropBox : m_MediaBox;
			ContentStreamBuilder.RotateToPage(m_PageGraphics.ContentStream.InternalStream, box.LLX, box.LLY, box.URX, box.URY, Rotation);
		}

		// Removes image objects from page resources dictionary.
		private void SplitDisk(PdfCosDictionary resources)
		{
			PdfCosDictionary xdict = resources[PdfNames.XObject] as PdfCosDictionary;

			if (xdict != null)
			{
				// The key list is taken before entries are cleared during the loop.
				string[] xnames = xdict.Keys;

				foreach (string name in xnames)
				{
					PdfCosStream xobject = xdict[name] as PdfCosStream;

					if (xobject != null)
					{
						string subtype = xobject.GetKeyValueAsString(PdfNames.Subtype, "");

						if (subtype == "/Image")
						{
							// Image XObjects are cleared. Form XObjects are kept, but their own
							// resources are walked recursively.
							xdict[name] = null;
						}

						PdfCosDictionary xres = xobject[PdfNames.Resources] as PdfCosDictionary;

						if (xres != null)
						{
							SplitDisk(xres);
						}
					}
				}
			}
		}

		// Wraps the page content in save and restore graphic state operators.
		internal void ReplaceQueue()
		{
			// The flag makes the q/Q wrapping happen at most once per page. Repeated calls to Save
			// would otherwise nest another pair.
			if (m_ResourcesDictionaryCreated == false)
			{
				m_ResourcesDictionaryCreated = true;

				PdfCosArray contents = contentStreamContainer[PdfNames.Contents] as PdfCosArray;

				// A single content stream is converted into an array so that the hook streams can
				// be inserted around it.
				if (contents == null)
				{
					contents = new PdfCosArray();
					PdfCosStream content = contentStreamContainer[PdfNames.Contents] as PdfCosStream;

					if (content != null)
					{
						contents.Add(content);
					}

					contentStreamContainer[PdfNames.Contents] = contents;
				}

				// Writes inline save state operator at the begining of the page content.
				PdfCosStream hook = new PdfCosStream();
				hook.InternalStream = new PdfBlockStream();
				PdfSyntaxWriter.WriteText(hook.InternalStream, " q\n");
				contents.Insert(0, hook);

				// Writes inline restore state operator at the end of the page content.
				PdfCosStream unhook = new PdfCosStream();
				unhook.InternalStream = new PdfBlockStream();
				PdfSyntaxWriter.WriteText(unhook.InternalStream, " Q\n");
				PdfSyntaxWriter.WritePageClip(unhook, m_CropBox != null ? m_CropBox : m_MediaBox);
				contents.Add(unhook);
			}
		}

		#endregion

		#region Public properties

		/// <summary>
		///		The low level pdf page dictionary.
		/// </summary>
		public PdfCosDictionary CosDictionary
		{
			get
			{
				return contentStreamContainer;
			}
		}

		// Gets or sets parent document
		public PdfFixedDocument Document
		{
			get
			{
				return m_Document;
			}
			internal set
			{
				m_Document = value;
			}
		}

		/// <summary>
		///		Returns the annotation collection.
		/// </summary>
		public PdfAnnotationCollection Annotations
		{
			get
			{
				return m_AnnotationCollection;
			}
		}

		/// <summary>
		///		Returns the form fields collection.
		/// </summary>
		public PdfFieldCollection Fields
		{
			get
			{
				return m_FieldCollection;
			}
		}

		/// <summary>
		///		Gets the graphics object used for drawing on the page.
		/// </summary>
		public PdfPageGraphics Graphics
		{
			get
			{
				return m_PageGraphics;
			}
			internal set
			{
				// Setting null only detaches the under-content layer while it is the current one.
				// Drawing then falls back to the over-content layer, and every other assignment is
				// ignored.
				if (m_PageGraphics == m_PageContentGraphics && value == null)
				{
					m_PageGraphics = m_PageExistingContent;
					m_PageContentGraphics = null;
				}
			}
		}

		/// <summary>
		///		Gets or sets the media box.
		/// </summary>
		public PdfStandardRectangle MediaBox
		{
			get
			{
				return m_MediaBox;
			}
			set
			{
				if (value == null)
				{
					throw new ArgumentNullException("MediaBox", "MediaBox cannot be null.");
				}

				if (m_MediaBox != value)
				{
					m_MediaBox = value;
					ContentStreamContainer[PdfNames.MediaBox] = m_MediaBox.CosArray;
				}

				// A crop box takes precedence for the graphics matrices, so a media box change
				// only affects them when no crop box is set.
				if (m_CropBox == null)
				{
					if (m_PageContentGraphics != null)
					{
						m_PageContentGraphics.SetToPage(m_MediaBox);
					}

					if (m_PageExistingContent != null)
					{
						m_PageExistingContent.SetToPage(m_MediaBox);
					}
				}
			}
		}

		/// <summary>
		///		Gets or sets the crop box.
		/// </summary>
		public PdfStandardRectangle CropBox
		{
			get
			{
				return m_CropBox;
			}
			set
			{
				if (value == null)
				{
					ContentStreamContainer.RemoveKey("/CropBox");
					m_CropBox = value;
				}
				else if (m_CropBox != value)
				{
					m_CropBox = value;
					ContentStreamContainer[PdfNames.CropBox] = m_CropBox.CosArray;
				}

				// Both layers are refreshed even when the crop box is removed, so that they fall
				// back to the media box.
				if (m_PageContentGraphics != null)
				{
					m_PageContentGraphics.SetToPage(m_CropBox != null ? m_CropBox : m_MediaBox);
				}

				if (m_PageExistingContent != null)
				{
					m_PageExistingContent.SetToPage(m_CropBox != null ? m_CropBox : m_MediaBox);
				}
			}
		}

		/// <summary>
		///		Gets or sets the art box. Art box is a rectangle describing the extent of meaningful content (including potential white space) on the page.
		/// </summary>
		public PdfStandardRectangle ArtBox
		{
			get
			{
				return m_ArtBox;
			}
			set
			{
				if (value == null)
				{
					ContentStreamContainer.RemoveKey("/ArtBox");
					m_ArtBox = null;
				}
				else if (m_ArtBox != value)
				{
					m_ArtBox = value;
					ContentStreamContainer[PdfNames.ArtBox] = m_ArtBox.CosArray;
				}
			}
		}

		/// <summary>
		///		Gets or sets the trim box.
		/// </summary>
		public PdfStandardRectangle TrimBox
		{
			get
			{
				return m_TrimBox;
			}
			set
			{
				if (value == null)
				{
					ContentStreamContainer.RemoveKey("/TrimBox");
					m_TrimBox = null;
				}
				else if (m_TrimBox != value)
				{
					m_TrimBox = value;
					ContentStreamContainer[PdfNames.TrimBox] = m_TrimBox.CosArray;
				}
			}
		}

		/// <summary>
		///		Gets or sets the bleed box.
		/// </summary>
		public PdfStandardRectangle BleedBox
		{
			get
			{
				return m_BleedBox;
			}
			set
			{
				if (value == null)
				{
					ContentStreamContainer.RemoveKey("/BleedBox");
					m_BleedBox = null;
				}
				else if (m_BleedBox != value)
				{
					m_BleedBox = value;
					ContentStreamContainer[PdfNames.BleedBox] = m_BleedBox.CosArray;
				}
			}
		}

		/// <summary>
		///		Gets or sets the width of the page.
		/// </summary>
		public double Width
		{
			get
			{
				int rotation = Math.Abs(Rotation);
				PdfStandardRectangle relbox = CropBox;

				// if CropBox is not set take width from MediaBox
				if (relbox == null)
				{
					relbox = MediaBox;
				}

				// At 90 or 270 degrees the displayed width is the box height. For example, a 612 x
				// 792 box rotated 90 reports a width of 792.
				switch (rotation)
				{
					case 0:

					case 180:

						return relbox.Width;

					default:

						return relbox.Height;
				}
			}
			set
			{
				if (value <= 0.0d)
				{
					throw new ArgumentOutOfRangeException("Width");
				}

				int rotation = Math.Abs(Rotation);
				bool swapNeeded = (rotation == 90 || rotation == 270);
				PdfStandardRectangle relbox = CropBox;

				if (relbox == null)
				{
					relbox = new PdfStandardRectangle(m_MediaBox.LLX, m_MediaBox.LLY, m_MediaBox.URX, m_MediaBox.URY); // make a copy
				}

				// At 90 or 270 degrees the visible width is the box height, so the height is
				// changed instead. The media box is resized in place as well as the crop box.
				if (swapNeeded)
				{
					relbox.Height = value;
					m_MediaBox.Height = value;
				}
				else
				{
					relbox.Width = value;
					m_MediaBox.Width = value;
				}

				// Assigning through CropBox writes /CropBox into the dictionary and refreshes both
				// graphics layers. A page without a crop box gains one here.
				CropBox = relbox;
			}
		}

		/// <summary>
		///		Gets or sets the height of the page.
		/// </summary>
		public double Height
		{
			get
			{
				int rotation = Math.Abs(Rotation);
				PdfStandardRectangle relbox = CropBox;

				// if CropBox is not set take width from MediaBox
				if (relbox == null)
				{
					relbox = MediaBox;
				}

				switch (rotation)
				{
					case 0:

					case 180:

						return relbox.Height;

					default:

						return relbox.Width;
				}
			}
			set
			{
				if (value <= 0.0d)
				{
					throw new ArgumentOutOfRangeException("Height");
				}

				int rotation = Math.Abs(Rotation);
				bool swapNeeded = (rotation == 90 || rotation == 270);
				PdfStandardRectangle relbox = CropBox;

				if (relbox == null)
				{
					relbox = new PdfStandardRectangle(m_MediaBox.LLX, m_MediaBox.LLY, m_MediaBox.URX, m_MediaBox.URY); // make a copy
				}

				// At 90 or 270 degrees the visible height is the box width, so the width is
				// changed instead.
				if (swapNeeded)
				{
					relbox.Width = value;
					m_MediaBox.Width = value;
				}
				else
				{
					relbox.Height = value;
					m_MediaBox.Height = value;
				}

				CropBox = relbox;
			}
		}

		/// <summary>
		///		Gets or sets the rotation of the page in clock-wise direction.
		/// </summary>
		/// <remarks>
		///		Only 0, 90, 180 and 270 degree angles are valid values.
		/// </remarks>
		public int Rotation
		{
			get
			{
				int rotation = ContentStreamContainer.GetKeyValueAsInteger("/Rotate", 0);

				// Normalizes any stored /Rotate into 0..359. For example, -90 becomes 270 and 450
				// becomes 90.
				for (; rotation < 0; rotation += 360)
				{

				}

				for (; rotation >= 360; rotation -= 360)
				{

				}

				return rotation;
			}
			set
			{
				switch (value)
				{
					case 0:

					case 90:

					case 180:

					case 270:

						// Rewriting the matrices only on a real change avoids work. A value
						// outside 0, 90, 180 and 270 never reaches the dictionary.
						if (Rotation != value)
						{
							ContentStreamContainer["/Rotate"] = new PdfCosNumber(value);

							// Take into account rotation while creating page cropbox matrix.
							if (m_PageContentGraphics != null)
							{
								m_PageContentGraphics.SetToPage(m_CropBox != null ? m_CropBox : m_MediaBox);
							}

							if (m_PageExistingContent != null)
							{
								m_PageExistingContent.SetToPage(m_CropBox != null ? m_CropBox : m_MediaBox);
							}
						}

						break;

					default:

						throw new ArgumentOutOfRangeException("Rotation");
				}
			}
		}

		/// <summary>
		///		Gets or sets the page viewport collection. Viewports are rectangular regions on a page that can contain geospatial (Geographic Information System) or measurement data.
		/// </summary>
		public PdfViewportCollection Viewports
		{
			get
			{
				return m_Viewports;
			}
			set
			{
				m_Viewports = value;

				if (m_Viewports != null)
				{
					CosDictionary[PdfNames.VP] = m_Viewports.DisableActivator;
				}
				else
				{
					CosDictionary[PdfNames.VP] = null;
				}
			}
		}

		/// <summary>
		///		Returns content groups of this page.
		/// </summary>
		public PdfOptionalContentGroupCollection OptionalContentGroups
		{
			get
			{
				return m_OptionalContentGroups;
			}
			internal set
			{
				m_OptionalContentGroups = value;
			}
		}

		#endregion

		#region Public methods

		/// <summary>
		///		Sets the page graphics position.
		/// </summary>
		/// <param name="graphicsPosition">The PdfPageGraphicsPosition defines the position of added page graphics.</param>
		public void SetGraphicsPosition(PdfPageGraphicsPosition graphicsPosition)
		{
			// The position can only be chosen when the page was opened for adding content. A new
			// page has only the over-content layer.
			if (m_PageContentGraphics != null)
			{
				m_PageGraphics = (graphicsPosition == PdfPageGraphicsPosition.OverExistingPageContent) ? m_PageExistingContent : m_PageContentGraphics;
			}
		}

		/// <summary>
		///		Saves the page to PDF.
		/// </summary>
		public void Save()
		{
			if (m_Document == null)
			{
				throw new InvalidOperationException("The page must be included in a document before it can be saved.");
			}

			if (m_Document.IncrementalWriter == null)
			{
				throw new InvalidOperationException("Save procedure must be initiated using PdfDocument.BeginSave before saving the page.");
			}

			// The page content is wrapped before its objects are collected, so the hook streams
			// are numbered and written too.
			ReplaceQueue();

			// The returned dictionary's keys are the objects to write, in the order in which they
			// are numbered and written.
			Dictionary<IIndirectObject, bool> objectsToSave = m_Document.PdfFile.TrailerDictionary.DeletePackage(contentStreamContainer);

			// Object numbers continue from the writer's current counter. Each object advances it
			// by as many numbers as it consumes.
			long objectNumber = m_Document.IncrementalWriter.ObjectNumber;

			foreach (KeyValuePair<IIndirectObject, bool> o in objectsToSave)
			{
				objectNumber = o.Key.AssignObjectNumber(m_Document.IncrementalWriter, objectNumber);
			}

			// The writer is told that the last number used is objectNumber - 1, before any object
			// is written.
			m_Document.IncrementalWriter.ResizeObjectOffsets(objectNumber - 1);

			PdfCosName type = null;
			PdfCosDictionaryContainer dict = null;

			foreach (KeyValuePair<IIndirectObject, bool> o in objectsToSave)
			{
				dict = o.Key as PdfCosDictionaryContainer;

				if (dict != null)
				{
					type = dict[PdfNames.Type] as PdfCosName;

					// Font and font descriptor dictionaries are numbered but not written here.
					if (type != null && (type.Value == "/FontDescriptor" || type.Value == "/Font"))
					{
						continue;
					}
				}

				o.Key.Write(m_Document.IncrementalWriter, o.Key.Number);
			}

			// The counter is stored back so that the next page or image save continues after these
			// numbers.
			m_Document.IncrementalWriter.ObjectNumber = objectNumber;

			m_AnnotationCollection = null;
			m_FieldCollection = null;
			m_PageContentGraphics = null;
			m_PageExistingContent = null;

			PdfCosObject resources = contentStreamContainer[PdfNames.Resources];
			PdfCosDictionary resourcesDict = resources as PdfCosDictionary;
			PdfCosObject parent = contentStreamContainer[PdfNames.Parent];

			// After writing, the dictionary is emptied except for Parent, Resources and Type. This
			// releases the content and annotations while the page stays reachable in the tree.
			contentStreamContainer.Release();

			contentStreamContainer[PdfNames.Parent] = parent;
			contentStreamContainer[PdfNames.Resources] = resources;
			contentStreamContainer[PdfNames.Type] = PdfNames.Page;

			// Images in the kept resources are dropped, including those inside nested form
			// XObjects.
			if (resourcesDict != null)
			{
				SplitDisk(resourcesDict);
			}
		}

		/// <summary>
		///		Saves page compressed images right as they are found on page content, removes image objects from resources dictionary.
		/// </summary>
		public void SaveImages()
		{
			if (m_Document == null)
			{
				throw new InvalidOperationException("The page must be included in a document before images can be saved.");
			}

			if (m_Document.IncrementalWriter == null)
			{
				throw new InvalidOperationException("Save procedure must be initiated using PdfDocument.BeginSave before saving the images.");
			}

			List<IIndirectObject> imgObjects = new List<IIndirectObject>();

			PdfCosDictionary resourcesDict = contentStreamContainer[PdfNames.Resources] as PdfCosDictionary;

			if (resourcesDict != null)
			{
				PdfCosDictionary xdict = resourcesDict[PdfNames.XObject] as PdfCosDictionary;

				if (xdict != null)
				{
					string[] xnames = xdict.Keys;

					foreach (string name in xnames)
					{
						PdfCosStream imgData = xdict[name] as PdfCosStream;

						if (imgData != null)
						{
							// Each image stream is collected together with the objects it
							// references.
							Dictionary<IIndirectObject, bool> objectsToSave = m_Document.PdfFile.TrailerDictionary.DeletePackage(imgData);

							foreach (KeyValuePair<IIndirectObject, bool> o in objectsToSave)
							{
								imgObjects.Add(o.Key);
							}
						}
					}
				}
			}

			long objectNumber = m_Document.IncrementalWriter.ObjectNumber;

			for (int i = 0; i < imgObjects.Count; i++)
			{
				objectNumber = imgObjects[i].AssignObjectNumber(m_Document.IncrementalWriter, objectNumber);
			}

			m_Document.IncrementalWriter.ResizeObjectOffsets(objectNumber - 1);

			for (int i = 0; i < imgObjects.Count; i++)
			{
				imgObjects[i].Write(m_Document.IncrementalWriter, imgObjects[i].Number);
			}

			m_Document.IncrementalWriter.ObjectNumber = objectNumber;

			for (int i = 0; i < imgObjects.Count; i++)
			{
				PdfCosStream img = imgObjects[i] as PdfCosStream;

				if (img != null)
				{
					// cut all links for freeing memory
					img.InternalStream = null;
				}
			}
		}

		/// <summary>
		///		Saves the graphics layer compressed right as it is found on page content.
		/// </summary>
		public void SaveGraphics()
		{
			if (m_Document == null)
			{
				throw new InvalidOperationException("The page must be included in a document before images can be saved.");
			}

			if (m_Document.IncrementalWriter == null)
			{
				throw new InvalidOperationException("Save procedure must be initiated using PdfDocument.BeginSave before saving the images.");
			}

			long objectNumber = m_Document.IncrementalWriter.ObjectNumber;

			PdfCosArray contents = contentStreamContainer[PdfNames.Contents] as PdfCosArray;

			for (int i = 0; i < contents.Length; i++)
			{
				PdfCosStream imgData = contents[i] as PdfCosStream;

				// Only streams with a /Filter are written here. Unfiltered content streams are
				// left for the normal page save.
				if (imgData != null && imgData[PdfNames.Filter] != null)
				{
					objectNumber = imgData.SetObjectNumber(m_Document.IncrementalWriter, objectNumber);
				}
			}

			// The same numbering scheme is used as in Save: reserve the numbers, report the last
			// one, then write.
			m_Document.IncrementalWriter.ResizeObjectOffsets(objectNumber - 1);

			for (int i = 0; i < contents.Length; i++)
			{
				PdfCosStream imgData = contents[i] as PdfCosStream;

				if (imgData != null && imgData[PdfNames.Filter] != null)
				{
					imgData.Save(m_Document.IncrementalWriter, imgData.ObjectNumber);
					imgData.InternalStream = null;
				}
			}

			m_Document.IncrementalWriter.ObjectNumber = objectNumber;
		}

		/// <summary>
		///		Translates the specified Visual View pointtpoint to a Standard View point.
		/// </summary>
		public PdfPoint ConvertVisualPointToStandardPoint(PdfPoint point)
		{
			return PageHelper.VisualToPage(point, this);
		}

		/// <summary>
		///		Translates the specified Standard View pointtpoint to a Visual View point.
		/// </summary>
		public PdfPoint ConvertStandardPointToVisualPoint(PdfPoint point)
		{
			return PageHelper.PageToVisual(point, this);
		}

		/// <summary>
		///		Translates the specified Visual View visualRectangletangle to a Standard View standardRectangletangle.
		/// </summary>
		public PdfStandardRectangle ConvertVisualRectangleToStandardRectangle(PdfVisualRectangle visualRectangle)
		{
			PdfPoint p1 = ConvertVisualPointToStandardPoint(new PdfPoint(visualRectangle.Left, visualRectangle.Top));
			PdfPoint p2 = ConvertVisualPointToStandardPoint(new PdfPoint(visualRectangle.Left + visualRectangle.Width, visualRectangle.Top + visualRectangle.Height));
			// Min and max are used because the conversion may flip or rotate the axes. This keeps
			// the result's lower-left corner below and left of its upper-right corner.
			PdfStandardRectangle sr = new PdfStandardRectangle(Math.Min(p1.X, p2.X), Math.Min(p1.Y, p2.Y), Math.Max(p1.X, p2.X), Math.Max(p1.Y, p2.Y));

			return sr;
		}

		/// <summary>
		///		Translates the specified Standard View standardRectangletangle to a Visual View visualRectangletangle.
		/// </summary>
		public PdfVisualRectangle ConvertStandardRectangleToVisualRectangle(PdfStandardRectangle standardRectangle)
		{
			PdfPoint p1 = ConvertStandardPointToVisualPoint(standardRectangle.LL);
			PdfPoint p2 = ConvertStandardPointToVisualPoint(standardRectangle.UR);
			// Absolute differences keep the width and height non-negative after rotation.
			PdfVisualRectangle vr = new PdfVisualRectangle(Math.Min(p1.X, p2.X), Math.Min(p1.Y, p2.Y), Math.Abs(p2.X - p1.X), Math.Abs(p2.Y - p1.Y));

			return vr;
		}

		#endregion
	}
}
