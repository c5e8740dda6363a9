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

		internal virtual double FormatCondition
		{
			get { return 0; }
		}

		internal virtual double CloseDialog
		{
			get { return FormatCondition; }
		}

		internal virtual double SelectProcess
		{
			get { return 0; }
		}

		internal virtual double DeployLine
		{
			get { return SelectProcess; }
			set { }
		}

		internal virtual bool GenerateTemplate
		{
			get { return false; }
		}

		internal virtual bool ToggleImage(PdfFormattedBlock block)
		{
			return false;
		}

		internal virtual void ClearPartition(PdfFormattedBlock block)
		{
		}

		#endregion Internal
	}
}
