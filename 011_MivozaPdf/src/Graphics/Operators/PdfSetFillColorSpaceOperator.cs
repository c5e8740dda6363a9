/*
 * Writes a color space resource name as the operand. When a PdfColorSpace has been assigned
 * through ColorSpace, it also stores that color space in the resources of the context's content
 * stream container under the same name. That step runs after the base output, creates the
 * Resources and ColorSpace dictionaries when they are missing, and depends on the change flag.
 */
using System;
using System.IO;

using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetFillColorSpaceOperator : PdfContentStreamOperator
	{
		public PdfSetFillColorSpaceOperator():base(PdfContentStreamOperatorType.SetFillColorSpace)
		{
		}

		public PdfSetFillColorSpaceOperator(PdfCosName colorSpaceID):base(PdfContentStreamOperatorType.SetFillColorSpace)
		{
			this.colorSpaceID = colorSpaceID;
		}

		/// <summary>
		/// This constructor sets the field directly, so the change flag stays false and WriteTo
		/// adds no resource entry for this color space.
		/// </summary>
		internal PdfSetFillColorSpaceOperator(PdfCosName colorSpaceID, PdfColorSpace colorSpace) : this(colorSpaceID)
		{
			this.colorSpace = colorSpace;
		}

		public PdfCosName ColorSpaceID
		{
			get
			{
				return this.colorSpaceID;
			}
			set
			{
				if (value == null)
				{
					throw new ArgumentNullException("ColorSpaceID");
				}

				this.colorSpaceID = value;
			}
		}

		public PdfColorSpace ColorSpace
		{
			get
			{
				return this.colorSpace;
			}
			set
			{
				// The resource entry is written once a value has differed from the current one
				// by reference; assigning the same instance again leaves the flag as it was.
				this.colorSpaceChanged |= !(value == this.colorSpace);
				this.colorSpace = value;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			if (this.colorSpaceID != null)
			{
				PdfSyntaxWriter.WriteText(stream, this.colorSpaceID.Value);
				stream.WriteByte((byte)' ');
			}
			else
			{
				return;
			}

			base.WriteTo(stream);

			// The flag is not cleared after writing, so each later WriteTo stores the entry again
			// under the same key, replacing the earlier value. A flag set by assigning null adds
			// nothing, because of the null check below.
			if (this.colorSpaceChanged)
			{
				if (this.colorSpace != null && this.Context != null)
				{
					PdfCosDictionary resources = this.Context.ContentStreamContainer[PdfNames.Resources] as PdfCosDictionary;

					if (resources == null)
					{
						resources = new PdfCosDictionary();
						this.Context.ContentStreamContainer[PdfNames.Resources] = resources;
					}

					PdfCosDictionary dictionary = resources[PdfNames.ColorSpace] as PdfCosDictionary;

					if (dictionary == null)
					{
						dictionary = new PdfCosDictionary();
						resources[PdfNames.ColorSpace] = dictionary;
					}

					dictionary[this.colorSpaceID] = this.colorSpace.CosColorSpace;
				}
			}
		}

		private PdfCosName colorSpaceID;
		private bool colorSpaceChanged;
		private PdfColorSpace colorSpace;
	}
}
