/*
 * Code-behind for the support window. Assigning a view-model through the property also makes it
 * the data context, and the handlers let the user drag the window by its dock panel or close it.
 */
#region

using System.Windows;
using System.Windows.Input;
using Zenbetra.Outlook.WPF.ViewModels;

#endregion

namespace Zenbetra.Outlook.WPF
{
	public partial class SupportFormUI
	{
		private SupportFormVM _CurrentSupportFormVM;

		public SupportFormVM CurrentSupportFormVM
		{
			get => _CurrentSupportFormVM;
			set
			{
				_CurrentSupportFormVM = value;
				// Setting the DataContext here means the XAML bindings follow each newly assigned
				// view-model, not just the stored field.
				DataContext = _CurrentSupportFormVM;
			}
		}

		public SupportFormUI() => InitializeComponent();


		#region Support window common functions

		private void DockPanel_MouseLeftButtonDown(object sender, MouseButtonEventArgs e) => DragMove();

		private void ButtonClose_Click(object sender, RoutedEventArgs e) => base.Close();

		#endregion
	}
}
