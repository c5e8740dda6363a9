/*
 * Writes a marked-content tag name as the single operand ahead of the base operator output. The
 * Tag setter rejects null, but both constructors let the tag stay null.
 */
using System;
using System.IO;

using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfDefineMarkedContentOperator : PdfContentStreamOperator
	{
		public PdfDefineMarkedContentOperator() : base(PdfContentStreamOperatorType.DefineMarkedContent)
		{
		}

		public PdfDefineMarkedContentOperator(PdfCosName tag) : base(PdfContentStreamOperatorType.DefineMarkedContent)
		{
			this.tag = tag;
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

		internal override void WriteTo(Stream stream)
		{
			// When the tag is null, neither the operand nor its space is written, yet the base
			// output still follows.
			if (this.tag != null)
			{
				PdfSyntaxWriter.WriteText(stream, this.tag.Value);
				stream.WriteByte((byte)' ');
			}

			base.WriteTo(stream);
		}

		private PdfCosName tag;
	}
}
