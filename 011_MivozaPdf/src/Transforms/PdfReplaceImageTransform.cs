using System;
using System.Collections.Generic;
using Mivoza.Pdf.Content;
using Mivoza.Pdf.Core;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics.Operators;
using Mivoza.Pdf.Imaging;

namespace Mivoza.Pdf.Transforms
{
	/// <summary>
	/// Represents a transform for page content that allows to replace any image
	///	 in page content with user specified image.
	/// </summary>
	public class PdfReplaceImageTransform : PdfPageTransform
	{
		/// <summary>
		/// Gets or sets a boolean value indicating whether Mivoza.Pdf should automatically decode original image and pass decoded representation
		///	 to the external event handler. If set to false decoded image will not be passed to the external event handler.
		///	 Default value is false.
		/// </summary>
		public bool DecodeOldImage
		{
			get
			{
				return _decodeOldImage;
			}
			set
			{
				_decodeOldImage = value;
			}
		}

		/// <summary>
		/// Initializes new instance of PdfReplaceImageTransform class.
		/// </summary>
		public PdfReplaceImageTransform()
		{
			_decodeOldImage = false;
		}

		private EventHandler<PdfReplaceImageEventArgs> _replaceImage;

        /// <summary>
        /// Occurs when the image needs to be replaced.
        /// </summary>
        public event EventHandler<PdfReplaceImageEventArgs> ReplaceImage
		{
			add
			{
				_replaceImage += value;
			}
			remove
			{
				_replaceImage -= value;
			}
		}

        bool _decodeOldImage;

		/// <summary>
		/// Only image XObject display operators are handled. All other operators pass through
		/// unchanged.
		/// </summary>
		protected override void TransformOperator(Graphics.Operators.PdfContentStreamOperator input, List<Graphics.Operators.PdfContentStreamOperator> output)
		{
			PdfDisplayImageXObjectOperator displayOp = input as PdfDisplayImageXObjectOperator;

			if (displayOp != null)
			{
				PdfCosDictionary res = this.Context.ContentStreamContainer[PdfNames.Resources] as PdfCosDictionary;
				if (res != null)
				{
					PdfCosDictionary xobjs = res[PdfNames.XObject] as PdfCosDictionary;

					if (xobjs != null)
					{
						PdfCosStream imageXObj = xobjs[displayOp.ImageID] as PdfCosStream;

						PdfVisualImage oldImage = null;

						// The image is decoded only on request. Otherwise OldImage is null in the
						// handler.
						if (imageXObj != null && _decodeOldImage)
						{
							oldImage = PdfImageDecoder.ShowTemplate(imageXObj, true);
						}

						// The handler is called even when the named resource is missing or is not
						// a stream.
						if (_replaceImage != null)
						{
							PdfReplaceImageEventArgs args = new PdfReplaceImageEventArgs(oldImage, displayOp.ImageID);
							_replaceImage(this, args);

							if (args.Handled)
							{
								if (args.NewImage != null)
								{
									// The new image is stored under NewImageID. When that differs
									// from the old ID, the old resource entry stays in place.
									xobjs[args.NewImageID] = args.NewImage.ImageObject;
									input = new PdfDisplayImageXObjectOperator(args.NewImageID);
								}
								else
								{
									// Handled with no new image removes both the display operator
									// and the resource entry.
									input = null;
									xobjs[displayOp.ImageID] = null;
								}
							}
						}
					}
				}
			}

			if (input != null)
			{
				output.Add(input);
			}
		}
	}
}
