/*
 * Models the set-shading operator. Only the shading's resource name is ever written, while an
 * optional dictionary lets the Shading property build the shading object on demand.
 */
using System;
using System.IO;

using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetShadingOperator : PdfContentStreamOperator
	{
		private PdfCosDictionaryContainer shadingDictionary;
		private PdfCosName shadingName;
		private PdfShading shading;

		public PdfSetShadingOperator()
			: base(PdfContentStreamOperatorType.SetShading)
		{
		}

		public PdfSetShadingOperator(PdfCosName shadingID)
			: this(shadingID, null)
		{
		}

		internal PdfSetShadingOperator(PdfCosName name, PdfCosDictionaryContainer dictionary)
			: base(PdfContentStreamOperatorType.SetShading)
		{
			shadingName = name;
			shadingDictionary = dictionary;
		}

		public PdfCosName ShadingID
		{
			get { return shadingName; }
			set
			{
				if (value == null)
				{
					throw new ArgumentNullException("ShadingID");
				}
				shadingName = value;
			}
		}
		public PdfShading Shading
		{
			get
			{
				// The shading is built once and then cached. Without a dictionary, which the
				// public constructors never supply, this returns null every time.
				if (shading == null)
				{
					if (shadingDictionary != null)
						shading = PdfShading.CreateFromCosDictionary(shadingDictionary);
				}
				return shading;
			}
		}
		internal override void WriteTo(Stream stream)
		{
			// With no name set, nothing is written, not even the base output.
			if (shadingName != null)
			{
				PdfSyntaxWriter.WriteText(stream, shadingName.Value);
				stream.WriteByte((byte)' ');
				base.WriteTo(stream);
			}
		}
	}
}
