/*
 * Abstract base for formatted content blocks; its defaults describe a block with zero height and
 * width that neither wraps nor merges, so subclasses override only what they need.
 */
using System;

namespace Mivoza.Pdf.Graphics.FormattedContent
{
	/// <summary>
	/// Represents formatted block base class.
	/// </summary>
	public abstract class PdfFormattedBlock
	{
		#region Constructors

		///<summary>
		/// For details, see Object class documentation.
		/// </summary>
		public PdfFormattedBlock() { }

		#endregion Constructors

		#region Internal

		internal virtual double Height
		{
			get { return 0; }
		}

		internal virtual double CloseDialog
		{
			get { return Height; }
		}

		internal virtual double Width
		{
			get { return 0; }
		}

		internal virtual double JustifiedWidth
		{
			get { return Width; }
			// The setter discards the value, so JustifiedWidth keeps returning Width unless a
			// subclass overrides both accessors.
			set { }
		}

		internal virtual bool IsWrappable
		{
			get { return false; }
		}

		internal virtual bool CanMergeWith(PdfFormattedBlock block)
		{
			return false;
		}

		internal virtual void MergeWith(PdfFormattedBlock block)
		{
		}

		#endregion Internal
	}
}
