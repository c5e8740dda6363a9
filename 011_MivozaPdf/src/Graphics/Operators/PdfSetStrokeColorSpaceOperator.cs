/*
 * Writes a set-stroke-color-space operator by resource name. When a different color space object
 * has been assigned, it also registers that object in the content stream container's Resources
 * under the same name. The ColorSpace setter records the change, and WriteTo writes the name and
 * the base output, then updates the resources through Context.
 */
using System;
using System.IO;

using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Pcl;

namespace Mivoza.Pdf.Graphics.Operators
{
	public class PdfSetStrokeColorSpaceOperator : PdfContentStreamOperator
	{
		private PdfCosName colorSpaceName;
		/// <summary>
		/// Becomes true once a different object is assigned through ColorSpace and is never
		/// cleared, so every later write registers the space again. A space passed to the internal
		/// constructor leaves it false and is not registered.
		/// </summary>
		private bool colorSpaceChanged;
		private PdfColorSpace colorSpace;

		public PdfSetStrokeColorSpaceOperator()
			: base(PdfContentStreamOperatorType.SetStrokeColorSpace)
		{
		}

		public PdfSetStrokeColorSpaceOperator(PdfCosName colorSpaceID)
			: base(PdfContentStreamOperatorType.SetStrokeColorSpace)
		{
			colorSpaceName = colorSpaceID;
		}

		internal PdfSetStrokeColorSpaceOperator(PdfCosName name, PdfColorSpace space)
			: this(name)
		{
			colorSpace = space;
		}

		public PdfCosName ColorSpaceID
		{
			get { return colorSpaceName; }
			set
			{
				if (value == null)
				{
					throw new ArgumentNullException("ColorSpaceID");
				}
				colorSpaceName = value;
			}
		}

		public PdfColorSpace ColorSpace
		{
			get { return colorSpace; }
			set
			{
				colorSpaceChanged |= !ReferenceEquals(value, colorSpace);
				colorSpace = value;
			}
		}

		internal override void WriteTo(Stream stream)
		{
			if (colorSpaceName != null)
			{
				PdfSyntaxWriter.WriteText(stream, colorSpaceName.Value);
				stream.WriteByte((byte)' ');
				base.WriteTo(stream);
				if (colorSpaceChanged)
				{
					if (colorSpace != null)
					{
						if (Context != null)
						{
							// Missing Resources or ColorSpace dictionaries are created along the
							// way, and any existing entry under this name is replaced by the
							// assigned space.
							var resources = Context.ContentStreamContainer[PdfNames.Resources] as PdfCosDictionary;
							if (resources == null)
							{
								resources = new PdfCosDictionary();
								Context.ContentStreamContainer[PdfNames.Resources] = resources;
							}
							var colorSpaces = resources[PdfNames.ColorSpace] as PdfCosDictionary;
							if (colorSpaces == null)
							{
								colorSpaces = new PdfCosDictionary();
								resources[PdfNames.ColorSpace] = colorSpaces;
							}
							colorSpaces[colorSpaceName] = colorSpace.CosColorSpace;
						}
					}
				}
			}
		}
	}
}
