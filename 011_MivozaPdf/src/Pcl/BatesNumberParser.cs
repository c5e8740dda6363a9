using System;
using System.Collections.Generic;

namespace Mivoza.Pdf.Pcl
{
	/// <summary>
	/// Walks a content stream either to collect Bates numbers from /BatesN marked content
	/// (including nested forms) or, when RegisterDialog is set, to copy every operator outside such
	/// content into SortComponent.
	/// </summary>
	internal class BatesNumberParser : Content.PdfContentParser
	{
		private bool removeBatesNumbers;
		private byte[] copyBuffer;
		private Core.PdfBlockStream outputStream;
		private int batesNestingLevel;
		private long batesStartIndex;
		private List<string> batesNumbers;
		private List<Core.Cos.PdfCosStream> formStack;

		internal BatesNumberParser()
		{
			this.batesNumbers = new List<string>();
			this.formStack = new List<Core.Cos.PdfCosStream>();
			this.outputStream = new Core.PdfBlockStream();
			this.copyBuffer = new byte[16384];
			this.batesNestingLevel = 0;
			// -1 means no /BatesN section is open; a value of zero or more is the start of the
			// open section.
			this.batesStartIndex = -1;
		}

		internal bool RegisterDialog
		{
			get { return this.removeBatesNumbers;}
			set { this.removeBatesNumbers = value; }
		}

		internal Core.PdfBlockStream SortComponent
		{
			get { return this.outputStream; }
			set { this.outputStream = value; }
		}

		internal List<string> ReplaceForm
		{
			get { return this.batesNumbers; }
		}

		/// <summary>
		/// Removal mode routes every operator through CloseNode, so collection via SortMethod never
		/// runs during a strip.
		/// </summary>
		public override void HandleOperator(Graphics.Operators.PdfContentStreamOperatorType op, double[] doubleOperands, List<Core.Cos.PdfCosObject> objectOperands)
		{
			if (this.removeBatesNumbers)
			{
				this.CloseNode(op, doubleOperands, objectOperands);
				return;
			}

			this.SortMethod(op, doubleOperands, objectOperands);
		}

		internal void SortMethod(Graphics.Operators.PdfContentStreamOperatorType op, double[] doubleOperands, List<Core.Cos.PdfCosObject> objectOperands)
		{
			if (op == Graphics.Operators.PdfContentStreamOperatorType.DisplayXObject && objectOperands.Count > 0)
			{
				Core.Cos.PdfCosName xObjectName = objectOperands[0] as Core.Cos.PdfCosName;

				Core.Cos.PdfCosStream xObject = this.FindXObjectInResources(this.context as Core.Cos.PdfCosDictionary, xObjectName);
                if (xObject != null)
                {
                    string subType = xObject.GetKeyValueAsString("/Subtype", "");
                    // Forms already on the shared stack are skipped, so a form that draws itself
                    // directly or through others cannot recurse forever.
                    if (subType == "/Form" && !this.IsFormOnStack(xObject))
                    {
                        BatesNumberParser formParser = new BatesNumberParser();
                        // The child shares this stack, so the check above sees every form on the
                        // current drawing path.
                        formParser.formStack = this.formStack;

                        // Parent is set only while the form is parsed, apparently so resource
                        // lookups inside the form can fall back to this context; it is cleared
                        // again afterwards.
                        xObject[Core.PdfNames.Parent] = this.context as Core.Cos.PdfCosDictionary;

                        formParser.Context = xObject;
                        formParser.RegisterDialog = this.removeBatesNumbers;

                        this.formStack.Add(xObject);
                        try
                        {
                            formParser.ParseContent(xObject.DecodedStream, false, true);
                        }
                        finally
                        {
                            // Popped in finally so a parse failure does not leave the form marked
                            // as open and block later draws of it.
                            this.formStack.RemoveAt(this.formStack.Count - 1);
                        }

                        xObject[Core.PdfNames.Parent] = null;

                        for (int i = 0; i < formParser.ReplaceForm.Count; i++)
                        {
                            this.batesNumbers.Add(formParser.ReplaceForm[i]);
                        }
                    }
                }
            }
			else if (op == Graphics.Operators.PdfContentStreamOperatorType.BeginImage)
			{
				// Inline image data is binary and must be skipped by hand so its bytes are not
				// read as operators.
				this.logID.ParseDictionary(base.workBuffer, 0, 0);

				int currentByte = this.logID.Stream.ReadByte();
				// A CR LF after the image operator counts as one separator, so both bytes are
				// consumed.
				if (currentByte == (char)13 && this.logID.Stream.Peek() == (char)10)
				{
					currentByte = this.logID.Stream.ReadByte();
				}

				int previousByte = 0;
				while (currentByte != -1)
				{
					if (currentByte == (char)69)
					{
						currentByte = this.logID.Stream.ReadByte();
						// Only an EI followed by the byte accepted by DisconnectDockingPane is
						// taken as the end marker; an E without it keeps scanning.
						if (currentByte == (char)73 && PdfSyntax.IsWhiteSpace(this.logID.Stream.Peek()))
						{
							// EI preceded by the same kind of byte or by 62 ends the image and the
							// scan returns to normal parsing.
							if (PdfSyntax.IsWhiteSpace(previousByte) || previousByte == (char)62)
							{
								return;
							}
							else if (previousByte == (char)126)
							{
								break;
							}
						}
					}

					previousByte = currentByte;
					currentByte = this.logID.Stream.ReadByte();
				}
			}
			else if (op == Graphics.Operators.PdfContentStreamOperatorType.BeginMarkedContentPropertyList && objectOperands.Count > 1)
			{
				Core.Cos.PdfCosDictionary propertyList = objectOperands[1] as Core.Cos.PdfCosDictionary;
				string subtype = propertyList != null ? propertyList.GetKeyValueAsString("/Subtype", "") : "";
				if (subtype == "/BatesN")
				{
					string contents = propertyList.GetKeyValueAsString("/Contents", "");
					if (contents != "")
						this.batesNumbers.Add(contents);
				}
			}
		}

		private bool IsFormOnStack(Core.Cos.PdfCosStream form)
		{
			foreach (Core.Cos.PdfCosStream item in this.formStack)
			{
				if (ReferenceEquals(item, form))
					return true;
			}

			return false;
		}

		internal void CloseNode(Graphics.Operators.PdfContentStreamOperatorType op, double[] doubleOperands, List<Core.Cos.PdfCosObject> objectOperands)
		{
			// Captured before base handling, which may move the reader, so the exact operator byte
			// span is copied.
			long remainingLength = this.operatorEndIndex - this.operatorStartIndex;

			if (op == Graphics.Operators.PdfContentStreamOperatorType.BeginMarkedContentPropertyList)
			{
				// Inside a Bates section every nested marked-content begin raises the level, so
				// the matching end marker is found.
				if (this.batesNestingLevel > 0)
				{
					this.batesNestingLevel++;
				}
				else if (objectOperands.Count > 1)
				{
					Core.Cos.PdfCosDictionary propertyList = objectOperands[1] as Core.Cos.PdfCosDictionary;
					if (propertyList != null)
					{
						string subtype = propertyList.GetKeyValueAsString("/Subtype", "");
						if (subtype == "/BatesN")
						{
							this.batesNestingLevel++;
							this.batesStartIndex = this.operatorStartIndex;
						}
					}
				}
			}
			else if (op == Graphics.Operators.PdfContentStreamOperatorType.BeginMarkedContent)
			{
				if (this.batesNestingLevel > 0)
				{
					this.batesNestingLevel++;
				}
			}
			else if (op == Graphics.Operators.PdfContentStreamOperatorType.EndMarkedContent)
			{
				if (this.batesNestingLevel > 0)
				{
					this.batesNestingLevel--;
				}
			}

			if (this.batesNestingLevel == 0)
			{
				// The closing end marker of a Bates section is not copied; an end marker outside
				// any section is.
				if (op != Graphics.Operators.PdfContentStreamOperatorType.EndMarkedContent || (op == Graphics.Operators.PdfContentStreamOperatorType.EndMarkedContent && this.batesStartIndex < 0))
				{
					base.HandleOperator(op, doubleOperands, objectOperands);

					// The copy rereads the raw operator bytes from the source rather than
					// re-serialising the parsed operands.
					this.logID.Stream.Position = this.operatorStartIndex;

					while (remainingLength > 0)
					{
						int count = (int)Math.Min(remainingLength, this.copyBuffer.Length);

						// Read may return fewer bytes than asked; the loop subtracts the actual
						// count.
						count = this.logID.Stream.Read(this.copyBuffer, 0, count);

						this.outputStream.Write(this.copyBuffer, 0, count);

						remainingLength -= count;
					}
				}

				// The end marker that closes the Bates section resets the start so later end
				// markers are copied again.
				if (op == Graphics.Operators.PdfContentStreamOperatorType.EndMarkedContent && this.batesStartIndex >= 0)
				{
					this.batesStartIndex = -1;
				}
			}
		}
	}
}
