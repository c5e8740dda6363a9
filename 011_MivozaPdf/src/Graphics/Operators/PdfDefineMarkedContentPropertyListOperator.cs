/*
 * Writes a marked-content tag followed by a property list, either a name or a dictionary, ahead of
 * the base operator output. The setters reject null, and Properties also rejects any object type
 * other than Name or Dictionary. The two-argument constructor stores both values without these
 * checks. Each part is written only when it is present.
 */
using System;
using System.IO;

using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfDefineMarkedContentPropertyListOperator : PdfContentStreamOperator
	{
		public PdfDefineMarkedContentPropertyListOperator()
			: base(PdfContentStreamOperatorType.DefineMarkedContentPropertyList)
		{
		}

		public PdfDefineMarkedContentPropertyListOperator(PdfCosName tag, PdfCosObject properties)
			: base(PdfContentStreamOperatorType.DefineMarkedContentPropertyList)
		{
			this.tag = tag;
			this.properties = properties;
		}

		public PdfCosName Tag
		{
			get
			{
				return this.tag;
			}
			set
			{
				if (value == null)
				{
					throw new ArgumentNullException("Tag");
				}

				this.tag = value;
			}
		}

		public PdfCosObject Properties
		{
			get
			{
				return this.properties;
			}
			set
			{
				if (value == null)
				{
					throw new ArgumentNullException("Properties");
				}
				else if (value.Type != PdfCosObjectType.Name && value.Type != PdfCosObjectType.Dictionary)
				{
					throw new ArgumentOutOfRangeException("Properties", "Properties must be either a COS name or a COS dictionary.");
				}

				this.properties = value;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			if (this.tag != null)
			{
				PdfSyntaxWriter.WriteText(stream, this.tag.Value);
				stream.WriteByte((byte)' ');
			}

			if (this.properties != null)
			{
				// The property object serializes itself through its own Save call, given a fresh
				// SaveContext on the same stream with a PdfNoSecurityHandler. A space then
				// separates it from the base output.
				SaveContext ctx = new SaveContext(0, stream, new PdfNoSecurityHandler(), false);
				this.properties.Save(ctx, 0);

				stream.WriteByte((byte)' ');
			}

			base.WriteTo(stream);
		}

		private PdfCosName tag;
		private PdfCosObject properties;
	}
}
