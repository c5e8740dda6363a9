using System;
using Mivoza.Pdf.Content;
using Mivoza.Pdf.Core.Cos;
using Mivoza.Pdf.Graphics;

namespace Mivoza.Pdf.Transforms
{
	/// <summary>
	/// Represents event arguments which are passed to the external event handler on
	///	 PdfReplaceImageTransform.ReplaceImage event.
	/// </summary>
	public class PdfReplaceImageEventArgs : EventArgs
	{
		private PdfVisualImage _oldImage;
		private PdfCosName _oldImageID;

		private bool _handled;

		private PdfImage _newImage;
		private PdfCosName _newImageID;

		internal PdfReplaceImageEventArgs(PdfVisualImage oldImage, PdfCosName oldImageID)
		{
			_oldImage = oldImage;
			_oldImageID = oldImageID;

			// The new ID defaults to the old one, so setting only NewImage replaces the image
			// under its original name.
			_newImageID = oldImageID;

			_handled = false;
		}

		/// <summary>
		/// Gets an instance of the PdfVisualImage class representing unpacked original image.
		/// </summary>
		public PdfVisualImage OldImage
		{
			get
			{
				return _oldImage;
			}
		}

		/// <summary>
		/// Gets an instance of the PdfCosName class representing name of original image
		///	 in page resources dictionary.
		/// </summary>
		public PdfCosName OldImageID
		{
			get
			{
				return _oldImageID;
			}
		}

		/// <summary>
		/// True once the handler has set NewImage or NewImageID. When it stays false, the operator
		/// is left unchanged.
		/// </summary>
		internal bool Handled
		{
			get
			{
				return _handled;
			}
			set
			{
				_handled = value;
			}
		}

		/// <summary>
		/// Gets or sets an instance of the PdfImage class representing new image to be used instead of original one.
		/// </summary>
		public PdfImage NewImage
		{
			get
			{
				return _newImage;
			}
			set
			{
				// Setting this to null still marks the event as handled, which removes the image
				// from the page.
				_newImage = value;
				_handled = true;
			}
		}

		/// <summary>
		/// Gets or sets a name of the new image in page resources.
		/// </summary>
		public PdfCosName NewImageID
		{
			get
			{
				return _newImageID;
			}
			set
			{
				// A null ID would lead to a null resource key, so it is rejected here.
				if (value == null)
				{
					throw new ArgumentNullException("NewImageID");
				}

				_newImageID = value;
				_handled = true;
			}
		}
	}
}
