#region

using System.Windows.Controls;

#endregion

namespace Zenbetra.Outlook.WPF.Views
{
	public partial class Overview
	{
		/// <summary>
		/// The text blocks are filled by name from outside this class; nothing is set here.
		/// </summary>
		public Overview() => InitializeComponent();
	}
}
