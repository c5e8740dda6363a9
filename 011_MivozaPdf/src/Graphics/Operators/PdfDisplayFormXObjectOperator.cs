/*
 * Refers to a form XObject by its resource name, writes that name as the operand, and can resolve
 * the name to a PdfFormXObject on demand. The lookup reads the Resources dictionary of the
 * context's content stream container, then its XObject dictionary, then the entry under
 * FormXObjectID.
 */
using System;
using System.IO;

using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfDisplayFormXObjectOperator : PdfContentStreamOperator
	{
		public PdfDisplayFormXObjectOperator():base(PdfContentStreamOperatorType.DisplayXObject)
		{
		}

		public PdfDisplayFormXObjectOperator(PdfCosName formXObjectID):base(PdfContentStreamOperatorType.DisplayXObject)
		{
			this.formXObjectID = formXObjectID;
		}

		public PdfCosName FormXObjectID
		{
			get
			{
				return this.formXObjectID;
			}
			set
			{
				if (value == null)
				{
					throw new ArgumentNullException("FormXObjectID");
				}

				this.formXObjectID = value;
			}
		}

		public PdfFormXObject FormXObject
		{
			get
			{
				// A step yields null when its entry is missing or has another type. In that case
				// nothing is cached and the next get tries again, while a found stream is wrapped
				// once and then reused.
				if (this.formXObject == null)
				{
					PdfCosDictionary resources = this.Context.ContentStreamContainer[PdfNames.Resources] as PdfCosDictionary;

					if (resources != null)
					{
						PdfCosDictionary dictionary = resources[PdfNames.XObject] as PdfCosDictionary;

						if (dictionary != null)
						{
							PdfCosStream xdata = dictionary[this.formXObjectID] as PdfCosStream;

							if (xdata != null)
							{
								this.formXObject = new PdfFormXObject(xdata);
							}
						}
					}
				}

				return this.formXObject;
			}
			set
			{
				if (value == null)
				{
					throw new ArgumentNullException("FormXObject");
				}

				this.formXObject = value;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			if (this.formXObjectID != null)
			{
				PdfSyntaxWriter.WriteText(stream, this.formXObjectID.Value);
				stream.WriteByte((byte)' ');
			}
			else
			{
				// Without a name the method returns before the base call, so nothing at all is
				// written for this operator.
				return;
			}

			base.WriteTo(stream);
		}

		private PdfCosName formXObjectID;
		private PdfFormXObject formXObject;
	}
}
