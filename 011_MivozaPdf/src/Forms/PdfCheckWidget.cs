using System;
using System.Globalization;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Annotations;
using Mivoza.Pdf.Graphics;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Forms
{
	/// <devdoc>
	///     <seealso cref="Mivoza.Pdf.Forms.PdfCheckBoxWidget" />
	///     <seealso cref="Mivoza.Pdf.Forms.PdfRadioButtonWidget" />
	/// <include file='Doc/PdfCheckWidget.xml' path='//Doc/DocMembers/Members[@name="PdfCheckWidget"]/*' />
	/// </devdoc>
	public class PdfCheckWidget : PdfFieldWidget
	{
		/// <devdoc>
		///     <summary>
		///       Creates an instance of a PdfCheckWidget.
		///     </summary>
		///     <seealso cref="Mivoza.Pdf.Forms.PdfCheckBoxWidget" />
		///     <seealso cref="Mivoza.Pdf.Forms.PdfRadioButtonWidget" />
		/// <include file='Doc/PdfCheckWidget.xml' path='//Doc/DocMembers/Members[@name="PdfCheckWidget"]/Init/*' />
		/// </devdoc>
		public PdfCheckWidget()
		{
			// A new widget has no /AP yet, so it starts with the "Yes" export value and no /Opt
			// mapping.
			this.exportValue = "Yes";
			this.optionIndex = -1;
		}


		/// <summary>
		/// Loads an existing widget by deriving exportValue and optionIndex from its normal
		/// appearance keys. For example, /N keys "/Off" and "/1" with a parent /Opt of ["A", "B"]
		/// give exportValue "B" and optionIndex 1. Keys "/Off" and "/Yes" give "Yes" and -1.
		/// </summary>
		internal PdfCheckWidget(PdfCosDictionary cosDictionary) : base(cosDictionary)
		{
			// These defaults remain when there is no /AP, no /N, or only an /Off key.
			exportValue = "Yes";
			optionIndex = -1;

			PdfCosDictionary apCosDictionary = CosDict[PdfNames.AP] as PdfCosDictionary;

			if (apCosDictionary != null)
			{
				PdfCosDictionary normalAppearancesCosDictionary = apCosDictionary[PdfNames.N] as PdfCosDictionary;

				if (normalAppearancesCosDictionary != null)
				{
					var keys = normalAppearancesCosDictionary.Keys;

					foreach (string key in keys)
					{
						// The first key other than "/Off" is taken as the on state, and every path
						// below ends the loop with break, so later keys are ignored.
						if (key != "/Off")
						{
							// Drops the leading slash and unescapes the name, so "/Yes" becomes
							// "Yes".
							exportValue = PdfSyntax.UnescapeName(key.Substring(1));

							PdfCosDictionary formFieldParent = CosDict[PdfNames.Parent] as PdfCosDictionary;

							if (formFieldParent == null)
							{
								break;
							}

							// options is assigned before the checks that follow, so it can hold
							// the array even when optionIndex stays -1.
							options = formFieldParent[PdfNames.Opt] as PdfCosArray;

							if (options == null)
							{
								break;
							}

							int index = -1;

							// A non-integer key, or an index at or past the array length, leaves
							// the unescaped key name as the export value.
							if (!int.TryParse(exportValue, NumberStyles.Integer, CultureInfo.InvariantCulture, out index) || index >= options.Length)
							{
								break;
							}

							// For an indexed key, the export value is the /Opt entry at that
							// index, not the digits of the key.
							exportValue = options.GetElementAsString(index);

							optionIndex = index;

							break;
						}
					}
				}
			}
		}

		/// <summary>
		/// Builds the on-state name used as the appearance key and as the /AS value. With
		/// optionIndex -1 and exportValue "Yes" it gives "/Yes". With optionIndex 2 it gives "/2",
		/// whatever the export value is.
		/// </summary>
		internal string LoadPane
		{
			get
			{
				string menuItemProperty = "";

				if (this.optionIndex == -1)
				{
					menuItemProperty = "/" + PdfSyntax.EscapeName(this.ExportValue);
				}
				else
				{
					menuItemProperty = "/" + this.optionIndex;
				}

				return menuItemProperty;
			}
		}

		/// <summary>
		/// Reads the widget's /AS entry and treats a missing entry as "/Off".
		/// </summary>
		internal string PrintToolbar
		{
			get
			{
				return CosDict.GetKeyValueAsString("/AS", "/Off");
			}
			set
			{
				// Writes nothing when the value is unchanged.
				if (value != this.PrintToolbar)
				{
					CosDict[PdfNames.AS] = new PdfCosName(value);

					// The widget's own /V is rewritten only if it already holds a non-empty value.
					// A widget without /V gets none added here.
					if (CosDict.GetKeyValueAsString("/V", "") != "")
					{
						CosDict[PdfNames.V] = new PdfCosName(value);
					}
				}
			}
		}

		/// <devdoc>
		///     <summary>
		///       Gets or sets the check style.
		///     </summary>
		///     <remarks>
		///       This method returns Unknown if unable to determine the current check style.
		///     </remarks>
		/// <include file='Doc/PdfCheckWidget.xml' path='//Doc/DocMembers/Members[@name="CheckStyle"]/*' />
		/// </devdoc>
		public PdfCheckStyle CheckStyle
		{
			// Maps the single /MK /CA character to a style. A missing /MK, missing /CA or any
			// other character gives Unknown.
			get
			{
				PdfCheckStyle checkStyle = PdfCheckStyle.Unknown;

				PdfCosDictionary mkCosDictionary = CosDict[PdfNames.MK] as PdfCosDictionary;

				if (mkCosDictionary != null)
				{
					string checkSymbol = mkCosDictionary.GetKeyValueAsString("/CA", "");

					if (checkSymbol == "4")
					{
						checkStyle = PdfCheckStyle.Check;
					}
					else if (checkSymbol == "l")
					{
						checkStyle = PdfCheckStyle.Circle;
					}
					else if (checkSymbol == "8" || checkSymbol == "6" || checkSymbol == "7")
					{
						checkStyle = PdfCheckStyle.Cross;
					}
					else if (checkSymbol == "u")
					{
						checkStyle = PdfCheckStyle.Diamond;
					}
					else if (checkSymbol == "n")
					{
						checkStyle = PdfCheckStyle.Square;
					}
					else if (checkSymbol == "H")
					{
						checkStyle = PdfCheckStyle.Star;
					}
				}

				return checkStyle;
			}
			set
			{
				// Any known style is stored as one /CA character, and /MK is created when absent.
				if (value != PdfCheckStyle.Unknown)
				{
					PdfCosDictionary mkCosDictionary = CosDict[PdfNames.MK] as PdfCosDictionary;

					if (mkCosDictionary == null)
					{
						mkCosDictionary = new PdfCosDictionary();
						CosDict[PdfNames.MK] = mkCosDictionary;
					}

					// A style value not matched below falls back to the Check character "4".
					string checkSymbol = "4";

					if (value == PdfCheckStyle.Check)
					{
						checkSymbol = "4";
					}
					else if (value == PdfCheckStyle.Circle)
					{
						checkSymbol = "l";
					}
					else if (value == PdfCheckStyle.Cross)
					{
						checkSymbol = "8";
					}
					else if (value == PdfCheckStyle.Diamond)
					{
						checkSymbol = "u";
					}
					else if (value == PdfCheckStyle.Square)
					{
						checkSymbol = "n";
					}
					else if (value == PdfCheckStyle.Star)
					{
						checkSymbol = "H";
					}

					mkCosDictionary[PdfNames.CA] = new PdfCosString(checkSymbol);
				}
				else
				{
					// Unknown removes /CA, and removes /MK too when that leaves it empty.
					PdfCosDictionary mkCosDictionary = CosDict[PdfNames.MK] as PdfCosDictionary;

					if (mkCosDictionary != null)
					{
						mkCosDictionary[PdfNames.CA] = null;

						if (mkCosDictionary.Count == 0)
						{
							CosDict[PdfNames.MK] = null;
						}
					}
				}
				// The appearance is rebuilt on every set, including Unknown. In that case
				// DrawCheckMark draws no shape, so the on state looks the same as the off state.
				CreateAppearance();
			}
		}

		/// <devdoc>
		///     <summary>
		///       Gets or sets the export value.
		///     </summary>
		/// <include file='Doc/PdfCheckWidget.xml' path='//Doc/DocMembers/Members[@name="ExportValue"]/*' />
		/// </devdoc>
		public string ExportValue
		{
			get
			{
				return this.exportValue;
			}
			// Renames the on state, either by moving the appearance key or by rewriting the /Opt
			// entry.
			set
			{
				// This tests the incoming value.
				if (value == null || value.Length == 0)
				{
					throw new ArgumentException("ExportValue cannot be null or an empty string for a check widget.");
				}

				// Without an /Opt mapping, the export value is itself the state name. The /N
				// stream stored under the old escaped name is therefore moved to the new escaped
				// name, and the same stream object is reused. Only the /N sub-dictionary is
				// rekeyed here.
				if (optionIndex == -1)
				{
					// The old key must be computed before exportValue is overwritten on the next
					// line.
					string existingExportValue = "/" + PdfSyntax.EscapeName(this.exportValue);

					this.exportValue = value;

					PdfCosDictionary apCosDictionary = CosDict[PdfNames.AP] as PdfCosDictionary;

					if (apCosDictionary != null)
					{
						PdfCosDictionary normalAppearanceCosDictionary = apCosDictionary[PdfNames.N] as PdfCosDictionary;

						if (normalAppearanceCosDictionary != null)
						{
							PdfCosObject normalAppearancePageCosObject = normalAppearanceCosDictionary[existingExportValue];

							normalAppearanceCosDictionary.RemoveKey(existingExportValue);

							normalAppearanceCosDictionary["/" + PdfSyntax.EscapeName(this.exportValue)] = normalAppearancePageCosObject;
						}
					}
				}
				else
				{
					// With an /Opt mapping, the state keys are indices, so only the array entry at
					// optionIndex changes and the /AP keys stay as they are.
					this.exportValue = value;

					this.options[optionIndex] = new PdfCosString(value);
				}
			}
		}

		/// <devdoc>
		///     <summary>
		///       Gets or sets a value indicating whether the check box widget is checked.
		///     </summary>
		/// <include file='Doc/PdfCheckWidget.xml' path='//Doc/DocMembers/Members[@name="Checked"]/*' />
		/// </devdoc>
		public bool Checked
		{
			get
			{
				// Compares /AS with "/" plus the raw ExportValue when no index is used, and with
				// "/index" otherwise. For example, /AS "/1" with optionIndex 1 reads as checked.
				if (this.optionIndex == -1)
				{
					return this.PrintToolbar == "/" + this.ExportValue;
				}

				return this.PrintToolbar == "/" + this.optionIndex;
			}
			set
			{

				// When the field dictionary has no /T name, its /Parent is taken as the dictionary
				// that holds /V.
				PdfCosDictionary formFieldDictionary = this.Field.FieldDictionary;

				if (formFieldDictionary.GetKeyValueAsString("/T", "") == "")
				{
					formFieldDictionary = formFieldDictionary[PdfNames.Parent] as PdfCosDictionary;
				}

				// Checking resets /V to /Off first. Then every widget of the field with the same
				// ExportValue is switched on, and every other widget is switched off. /V ends as
				// the on state of the last matching widget, or stays /Off if none matched.
				if (value == true)
				{
					formFieldDictionary[PdfNames.V] = PdfNames.Off;

					for (int i = 0; i < this.Field.Widgets.Count; i++)
					{
						PdfCheckWidget widget = this.Field.Widgets[i] as PdfCheckWidget;

						if (widget.ExportValue == this.ExportValue)
						{
							// LoadPane is escaped, so it is unescaped before being stored as /AS.
							// /V is then copied from the value just stored.
							widget.PrintToolbar = PdfSyntax.UnescapeName(widget.LoadPane);
							formFieldDictionary[PdfNames.V] = new PdfCosName(widget.PrintToolbar);
						}
						else
						{
							widget.PrintToolbar = "/Off";
						}
					}
				}
				else
				{
					// Unchecking changes only widgets whose ExportValue matches this one, and
					// leaves other widgets as they are. /V is cleared only when it currently names
					// that widget's state.
					for (int i = 0; i < this.Field.Widgets.Count; i++)
					{
						PdfCheckWidget widget = this.Field.Widgets[i] as PdfCheckWidget;
						if (widget.ExportValue == this.ExportValue)
						{
							if (formFieldDictionary.GetKeyValueAsString("/V", "") == widget.PrintToolbar)
							{
								formFieldDictionary[PdfNames.V] = PdfNames.Off;
							}

							widget.PrintToolbar = "/Off";
						}
					}
				}
			}
		}

		/// <devdoc>
		///     <summary>
		///       Gets or sets an appearance.
		///     </summary>
		///     <seealso cref="Mivoza.Pdf.Annotations.PdfAnnotationAppearance" />
		/// <include file='Doc/PdfCheckWidget.xml' path='//Doc/DocMembers/Members[@name="CheckedStateNormalAppearance"]/*' />
		/// </devdoc>
		public PdfAnnotationAppearance CheckedStateNormalAppearance
		{
			get
			{
				return this.appearance;
			}
			// The setter writes only when a different object is assigned. The stream is stored in
			// /AP /N under the current on-state name, so exportValue and optionIndex must already
			// be final.
			set
			{
				if (this.appearance != value)
				{
					this.appearance = value;
					SetAppearanceStream("/N", LoadPane, this.appearance);
				}
			}
		}


		/// <devdoc>
		///     <summary>
		///       Gets or sets an appearance.
		///     </summary>
		///     <seealso cref="Mivoza.Pdf.Annotations.PdfAnnotationAppearance" />
		/// <include file='Doc/PdfCheckWidget.xml' path='//Doc/DocMembers/Members[@name="UncheckedStateNormalAppearance"]/*' />
		/// </devdoc>
		public PdfAnnotationAppearance UncheckedStateNormalAppearance
		{
			get
			{
				return this.offAppearance;
			}
			// Stores the stream under /AP /N /Off. Assigning null removes that key.
			set
			{
				if (this.offAppearance != value)
				{
					this.offAppearance = value;
					SetAppearanceStream("/N", "/Off", this.offAppearance);
				}
			}
		}

		/// <devdoc>
		///     <summary>
		///       Gets or sets an appearance.
		///     </summary>
		///     <seealso cref="Mivoza.Pdf.Annotations.PdfAnnotationAppearance" />
		/// <include file='Doc/PdfCheckWidget.xml' path='//Doc/DocMembers/Members[@name="CheckedStateRolloverAppearance"]/*' />
		/// </devdoc>
		public PdfAnnotationAppearance CheckedStateRolloverAppearance
		{
			get
			{
				return this.rolloverAppearance;
			}
			// Same as the checked normal setter, but writes into the /R sub-dictionary.
			set
			{
				if (this.rolloverAppearance != value)
				{
					this.rolloverAppearance = value;
					SetAppearanceStream("/R", LoadPane, this.rolloverAppearance);
				}
			}
		}


		/// <devdoc>
		///     <summary>
		///       Gets or sets an appearance.
		///     </summary>
		///     <seealso cref="Mivoza.Pdf.Annotations.PdfAnnotationAppearance" />
		/// <include file='Doc/PdfCheckWidget.xml' path='//Doc/DocMembers/Members[@name="UncheckedStateRolloverAppearance"]/*' />
		/// </devdoc>
		public PdfAnnotationAppearance UncheckedStateRolloverAppearance
		{
			get
			{
				return this.offRolloverAppearance;
			}
			// Writes or removes the /R /Off stream.
			set
			{
				if (this.offRolloverAppearance != value)
				{
					this.offRolloverAppearance = value;
					SetAppearanceStream("/R", "/Off", this.offRolloverAppearance);
				}
			}
		}

		/// <devdoc>
		///     <summary>
		///       Gets or sets an appearance when the mouse button is pressed down on the widget.
		///     </summary>
		///     <seealso cref="Mivoza.Pdf.Annotations.PdfAnnotationAppearance" />
		/// <include file='Doc/PdfCheckWidget.xml' path='//Doc/DocMembers/Members[@name="CheckedStateDownAppearance"]/*' />
		/// </devdoc>
		public PdfAnnotationAppearance CheckedStateDownAppearance
		{
			get
			{
				return this.downAppearance;
			}
			// Writes the checked stream into the /D sub-dictionary.
			set
			{
				if (this.downAppearance != value)
				{
					this.downAppearance = value;
					SetAppearanceStream("/D", LoadPane, this.downAppearance);
				}
			}
		}


		/// <devdoc>
		///     <summary>
		///       Gets or sets an appearance when the mouse button is pressed down on the widget.
		///     </summary>
		///     <seealso cref="Mivoza.Pdf.Annotations.PdfAnnotationAppearance" />
		/// <include file='Doc/PdfCheckWidget.xml' path='//Doc/DocMembers/Members[@name="UncheckedStateDownAppearance"]/*' />
		/// </devdoc>
		public PdfAnnotationAppearance UncheckedStateDownAppearance
		{
			get
			{
				return this.offDownAppearance;
			}
			// Writes or removes the /D /Off stream.
			set
			{
				if (this.offDownAppearance != value)
				{
					this.offDownAppearance = value;
					SetAppearanceStream("/D", "/Off", this.offDownAppearance);
				}
			}
		}

		/// <summary>
		/// Puts a state stream into /AP, or takes one out, for one appearance kind: /N, /R or /D.
		/// </summary>
		private void SetAppearanceStream(string appearanceSetting, string stateName, PdfAnnotationAppearance stateAppearance)
		{
			// The state name is re-escaped: the leading slash is dropped, the rest is escaped, and
			// the slash is added back before the name is used as a key.
			stateName = stateName.Substring(1);
			stateName = PdfSyntax.EscapeName(stateName);
			stateName = "/" + stateName;

			// A non-null appearance creates /AP and the sub-dictionary on demand and stores its
			// content stream container under the state name.
			if (stateAppearance != null)
			{
				PdfCosDictionary apCosDictionary = CosDict[PdfNames.AP] as PdfCosDictionary;

				if (apCosDictionary == null)
				{
					apCosDictionary = new PdfCosDictionary();
					CosDict[PdfNames.AP] = apCosDictionary;
				}

				PdfCosDictionary normalAppearancesCosDictionary = apCosDictionary[appearanceSetting] as PdfCosDictionary;

				if (normalAppearancesCosDictionary == null)
				{
					normalAppearancesCosDictionary = new PdfCosDictionary();
					apCosDictionary[appearanceSetting] = normalAppearancesCosDictionary;
				}

				normalAppearancesCosDictionary[stateName] = stateAppearance.ContentStreamContainer;
			}
			else
			{
				PdfCosDictionary apCosDictionary = CosDict[PdfNames.AP] as PdfCosDictionary;

				if (apCosDictionary != null)
				{
					PdfCosDictionary normalAppearancesCosDictionary = apCosDictionary[appearanceSetting] as PdfCosDictionary;

					if (normalAppearancesCosDictionary != null)
					{
						// For a null appearance the state key is removed, and an emptied
						// sub-dictionary is dropped from /AP. /AP itself is kept even when it
						// becomes empty.
						normalAppearancesCosDictionary.RemoveKey(stateName);

						if (normalAppearancesCosDictionary.Count == 0)
						{
							apCosDictionary.RemoveKey(appearanceSetting);
						}
					}
				}
			}
		}




		/// <summary>
		/// Loads existing appearance streams from /AP into the fields. For each of /N, /R and /D,
		/// "/Off" fills the unchecked slot. Any other key fills the checked slot, so with several
		/// non-off keys the last one read wins. IsDirty is turned off on each loaded stream.
		/// </summary>
		internal override void SortComponent()
		{
			PdfCosDictionary apCosDictionary = CosDict[PdfNames.AP] as PdfCosDictionary;

			if (apCosDictionary != null)
			{
				{
					PdfCosDictionary normalAppearancesCosDictionary = apCosDictionary[PdfNames.N] as PdfCosDictionary;

					if (normalAppearancesCosDictionary != null)
					{
						var keys = normalAppearancesCosDictionary.Keys;

						foreach (string key in keys)
						{
							if (key == "/Off")
							{
								PdfCosStream offCosStream = normalAppearancesCosDictionary[key] as PdfCosStream;

								if (offCosStream != null)
								{
									this.offAppearance = new PdfAnnotationAppearance(offCosStream);
									this.offAppearance.ContentStreamContainer.IsDirty = false;
								}
							}
							else
							{
								PdfCosStream normalAppearanceCosStream = normalAppearancesCosDictionary[key] as PdfCosStream;

								if (normalAppearanceCosStream != null)
								{
									this.appearance = new PdfAnnotationAppearance(normalAppearanceCosStream);
									this.appearance.ContentStreamContainer.IsDirty = false;
								}
							}
						}
					}
				}

				{
					PdfCosDictionary rolloverAppearancesCosDictionary = apCosDictionary[PdfNames.R] as PdfCosDictionary;

					if (rolloverAppearancesCosDictionary != null)
					{
						var keys = rolloverAppearancesCosDictionary.Keys;

						foreach (string key in keys)
						{
							if (key == "/Off")
							{
								PdfCosStream offCosStream = rolloverAppearancesCosDictionary[key] as PdfCosStream;

								if (offCosStream != null)
								{
									this.offRolloverAppearance = new PdfAnnotationAppearance(offCosStream);
									this.offRolloverAppearance.ContentStreamContainer.IsDirty = false;
								}
							}
							else
							{
								PdfCosStream rolloverAppearanceCosStream = rolloverAppearancesCosDictionary[key] as PdfCosStream;

								if (rolloverAppearanceCosStream != null)
								{
									this.rolloverAppearance = new PdfAnnotationAppearance(rolloverAppearanceCosStream);
									
									this.rolloverAppearance.ContentStreamContainer.IsDirty = false;
								}
							}
						}
					}
				}

				{
					PdfCosDictionary downAppearancesCosDictionary = apCosDictionary[PdfNames.D] as PdfCosDictionary;

					if (downAppearancesCosDictionary != null)
					{
						var keys = downAppearancesCosDictionary.Keys;

						foreach (string key in keys)
						{
							if (key == "/Off")
							{
								PdfCosStream offCosStream = downAppearancesCosDictionary[key] as PdfCosStream;

								if (offCosStream != null)
								{
									this.offDownAppearance = new PdfAnnotationAppearance(offCosStream);
									this.offDownAppearance.ContentStreamContainer.IsDirty = false;
								}
							}
							else
							{
								PdfCosStream downAppearanceCosStream = downAppearancesCosDictionary[key] as PdfCosStream;

								if (downAppearanceCosStream != null)
								{
									this.downAppearance = new PdfAnnotationAppearance(downAppearanceCosStream);
									this.downAppearance.ContentStreamContainer.IsDirty = false;
								}
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Regenerates only the normal on and off streams. The rollover and down streams are not
		/// rebuilt here. An empty rectangle produces nothing.
		/// </summary>
		internal override void CreateAppearance()
		{
			if (this.Rectangle.IsEmpty == true)
			{
				return;
			}

			PdfStandardRectangle mediaBox = this.Rectangle;

			int rotate = this.Rotation;

			double width = mediaBox.Width;
			double height = mediaBox.Height;

			// For quarter-turn rotations the stream size swaps width and height. For example, a 20
			// by 10 rectangle with rotation 90 gives a 10 by 20 stream.
			if (rotate == 90 || rotate == 270 || rotate == -90 || rotate == -270)
			{
				double temp = width;
				width = height;
				height = temp;
			}

			// Assigning the property first registers the stream under /AP /N. The drawing below
			// then fills that same registered object.
			this.CheckedStateNormalAppearance = new PdfAnnotationAppearance(width, height);
			this.CheckedStateNormalAppearance.Graphics.Reset();

			// One matrix array instance is assigned to both the on stream and the off stream.
			PdfCosArray matrix = CreateMatrix();

			appearance.ContentStreamContainer[PdfNames.Matrix] = matrix;

			// Passing "/N" makes the "/D" flag sent to ResolveAssembly false.
			DrawAppearance(appearance, "/N", true);

			this.UncheckedStateNormalAppearance = new PdfAnnotationAppearance(width, height);
			this.UncheckedStateNormalAppearance.Graphics.Reset();

			offAppearance.ContentStreamContainer[PdfNames.Matrix] = matrix;

			DrawAppearance(offAppearance, "/N", false);

		}

		private void DrawAppearance(PdfAnnotationAppearance stateAppearance, string appearanceSetting, bool drawCheckMark)
		{
			// The order matters: CloseNode, then ResolveAssembly, then the optional mark, and
			// CompressAndClose comes last to finish the stream. Drawing after CompressAndClose
			// would fall outside that step.
			CloseNode(stateAppearance);

			// The returned array is read by DrawCheckMark at indices 0 to 3 as left, bottom, right
			// and top insets.
			double[] props = ResolveAssembly(stateAppearance, appearanceSetting == "/D");

			if (drawCheckMark)
			{
				DrawCheckMark(stateAppearance, props);
			}

			stateAppearance.Graphics.CompressAndClose();
		}

		private void DrawCheckMark(PdfAnnotationAppearance stateAppearance, double[] borderWidths)
		{
			// The mark area is inset by each border width plus 2. For example, insets of [1,1,1,1]
			// on a 20 by 20 stream give the arguments 3, 3, 17, 17.
			PdfStandardRectangle boundingBox = new PdfStandardRectangle(borderWidths[0] + 2, borderWidths[1] + 2, stateAppearance.Width - borderWidths[2] - 2, stateAppearance.Height - borderWidths[3] - 2);

			PdfColor borderColor = this.TextColor;

			// With no TextColor, no color is set and no shape is drawn.
			if (borderColor != null)
			{
				// The int returned by GetComponents is passed along with doubleBuffer and offset 0
				// to both color setters.
				int savedColor = borderColor.GetComponents(doubleBuffer, 0);

				// Both fill and stroke colors are set because Cross strokes its lines while the
				// other styles fill their shapes. An Unknown style sets the colors but draws no
				// shape.
				ContentStreamBuilder.SetFillColorSpace(stateAppearance.Graphics.ContentStream.InternalStream, borderColor.ColorSpace.Name);

				ContentStreamBuilder.SetFillColor(stateAppearance.Graphics.ContentStream.InternalStream, borderColor.ColorSpace, doubleBuffer, 0, savedColor);

				ContentStreamBuilder.SetStrokeColorSpace(stateAppearance.Graphics.ContentStream.InternalStream, borderColor.ColorSpace.Name);

				ContentStreamBuilder.SetStrokeColor(stateAppearance.Graphics.ContentStream.InternalStream, borderColor.ColorSpace, doubleBuffer, 0, savedColor);

				switch (this.CheckStyle)
				{
					case PdfCheckStyle.Check:
					{
						var stack = stateAppearance.Graphics.ContentStream.InternalStream;
						// These transforms place the fixed check path in the mark area. They move
						// the origin to the top-left corner and scale by the area size divided by
						// fixed constants. They then shift by a fixed offset and flip y, so the
						// path's y values run downward.
						ContentStreamBuilder.ConcatenateMatrix(stack, 1, 0, 0, 1, boundingBox.LLX, boundingBox.URY);
						ContentStreamBuilder.ConcatenateMatrix(stack, boundingBox.Width / 11.83, 0, 0, boundingBox.Height / 11.426, 0, 0);
						ContentStreamBuilder.ConcatenateMatrix(stack, 1, 0, 0, 1, -1.3007813, 1.4000387);
						ContentStreamBuilder.ConcatenateMatrix(stack, 1, 0, 0, -1, 0, 0);
						string checkPath = "12.867188 1.4000387 m 13.130859 1.85707 l 11.414063 3.0699606 9.8232422 4.6051168 8.3583984 6.4625387 c 6.8935547 8.3199606 5.8359375 10.139297 5.1855469 11.920547 c 4.7988281 12.175429 l 4.4648438 12.392226 4.1777344 12.609023 3.9375 12.82582 c 3.8964844 12.614882 3.7822266 12.275039 3.5947266 11.806289 c 3.3925781 11.305312 l 2.953125 10.221328 2.5825195 9.4640036 2.2807617 9.0333395 c 1.9790039 8.6026754 1.6523438 8.3697653 1.3007813 8.334609 c 1.7753906 7.9010153 2.1884766 7.6842184 2.5400391 7.6842184 c 3.0263672 7.6842184 3.5595703 8.3375387 4.1396484 9.6441793 c 4.4560547 10.347304 l 5.4931641 8.4898825 6.7456055 6.778945 8.2133789 5.2144918 c 9.6811523 3.6500387 11.232422 2.3785543 12.867188 1.4000387 c f ";
						PdfSyntaxWriter.WriteText(stateAppearance.Graphics.ContentStream.InternalStream, checkPath);
						break;
					}
					case PdfCheckStyle.Circle:
					{
						ContentStreamBuilder.AddEllipse(stateAppearance.Graphics.ContentStream.InternalStream, boundingBox.LLX, boundingBox.LLY, boundingBox.Width, boundingBox.Height, 0);
						ContentStreamBuilder.FillPath(stateAppearance.Graphics.ContentStream.InternalStream);
						break;
					}
					case PdfCheckStyle.Cross:
					{
						// Draws both diagonals with a 1-unit line and strokes them.
						ContentStreamBuilder.SetLineWidth(stateAppearance.Graphics.ContentStream.InternalStream, 1);
						ContentStreamBuilder.AddLine(stateAppearance.Graphics.ContentStream.InternalStream, boundingBox.LLX, boundingBox.LLY, boundingBox.URX, boundingBox.URY);
						ContentStreamBuilder.AddLine(stateAppearance.Graphics.ContentStream.InternalStream, boundingBox.LLX, boundingBox.URY, boundingBox.URX, boundingBox.LLY);
						ContentStreamBuilder.StrokePath(stateAppearance.Graphics.ContentStream.InternalStream);
						break;
					}
					case PdfCheckStyle.Diamond:
					{
						// The four corners are the midpoints of the left, top, right and bottom
						// edges. For example, an area from 3,3 to 17,17 gives (3,10), (10,17),
						// (17,10) and (10,3), and the fill closes the shape.
						ContentStreamBuilder.MoveTo(stateAppearance.Graphics.ContentStream.InternalStream, boundingBox.LLX, boundingBox.LLY + boundingBox.Height / 2);
						ContentStreamBuilder.LineTo(stateAppearance.Graphics.ContentStream.InternalStream, boundingBox.LLX + boundingBox.Width / 2, boundingBox.URY);
						ContentStreamBuilder.LineTo(stateAppearance.Graphics.ContentStream.InternalStream, boundingBox.URX, boundingBox.LLY + boundingBox.Height / 2);
						ContentStreamBuilder.LineTo(stateAppearance.Graphics.ContentStream.InternalStream, boundingBox.LLX + boundingBox.Width / 2, boundingBox.LLY);
						ContentStreamBuilder.FillPath(stateAppearance.Graphics.ContentStream.InternalStream);
						break;
					}
					case PdfCheckStyle.Square:
					{
						// A rectangle with angle 0, filled, covers the whole mark area.
						ContentStreamBuilder.AddRotatedRectangle(stateAppearance.Graphics.ContentStream.InternalStream, boundingBox.LLX, boundingBox.LLY, boundingBox.Width, boundingBox.Height, 0);
						ContentStreamBuilder.FillPath(stateAppearance.Graphics.ContentStream.InternalStream);
						break;
					}
					case PdfCheckStyle.Star:
					{
						var stack = stateAppearance.Graphics.ContentStream.InternalStream;
						// Uses the same placement as the check path: translate to the top-left
						// corner, scale by fixed constants, apply a fixed offset, then flip y.
						ContentStreamBuilder.ConcatenateMatrix(stack, 1, 0, 0, 1, boundingBox.LLX, boundingBox.URY);
						ContentStreamBuilder.ConcatenateMatrix(stack, boundingBox.Width / 11.9, 0, 0, boundingBox.Height / 11.324, 0, 0);
						ContentStreamBuilder.ConcatenateMatrix(stack, 1, 0, 0, 1, -1.7688802, 3.052578);
						ContentStreamBuilder.ConcatenateMatrix(stack, 1, 0, 0, -1, 0, 0);
						string checkPath = "7.71875 3.052578 m 9.1236982 7.3774481 l 13.66862 7.3774481 l 9.9954424 10.051928 l 11.400391 14.376797 l 7.71875 11.702318 l 4.0371094 14.376797 l 5.4420571 10.051928 l 1.7688802 7.3774481 l 6.3138022 7.3774481 l f";
						PdfSyntaxWriter.WriteText(stateAppearance.Graphics.ContentStream.InternalStream, checkPath);
						break;
					}
				}
			}
		}




		internal override string SortMethod(PdfFont font, PdfColor fontColor)
		{
			var result = base.SortMethod(font, fontColor);

			// When no font is given, the base result is prefixed with a ZapfDingbats selection at
			// size 0.
			if (font == null)
			{
				result = "/ZapfDingbats 0 Tf " + result;
			}

			return result;
		}

        /// <summary>
        /// -1 means the on-state name is the export value. Any other value is the index into
        /// options and the on-state name is "/index".
        /// </summary>
        private int optionIndex;
        /// <summary>
        /// The parent field's /Opt array. It is set only by the loading constructor, and the
        /// ExportValue setter writes into it when optionIndex is not -1.
        /// </summary>
        private PdfCosArray options;
        /// <summary>
        /// Holds the unescaped export value. The ExportValue setter rejects null and empty values.
        /// </summary>
        protected string exportValue;
		/// <summary>
		/// Cached appearance streams for the off and rollover/down states. They are filled by
		/// SortComponent or by the appearance setters and are used for the change checks in those
		/// setters.
		/// </summary>
		private PdfAnnotationAppearance offAppearance;
		private PdfAnnotationAppearance rolloverAppearance;
		private PdfAnnotationAppearance offRolloverAppearance;
		private PdfAnnotationAppearance downAppearance;
		private PdfAnnotationAppearance offDownAppearance;



	}
}
