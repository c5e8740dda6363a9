#region

using System.Windows.Controls;

#endregion

namespace Zenbetra.Outlook.WPF.Views
{
	public partial class Overview
	{
		/// <summary>
		/// The text blocks are bound to the support data of the form's view-model.
		/// </summary>
		public Overview() => InitializeComponent();
	}
}
