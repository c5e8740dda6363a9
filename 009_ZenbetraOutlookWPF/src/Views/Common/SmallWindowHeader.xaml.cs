/*
 * Header control that exposes an icon string as a bindable dependency property. Its left-button
 * handler drags whichever window contains the header.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Zenbetra.Outlook.WPF.Views.Common
{
	public partial class SmallWindowHeader
	{
		/// <summary>
		/// An unset icon reads as an empty string rather than null.
		/// </summary>
		public static readonly DependencyProperty IconBase64StrProperty = DependencyProperty.Register("IconBase64Str", typeof(string), typeof(SmallWindowHeader), new PropertyMetadata(string.Empty));

		public string IconBase64Str
		{
			get { return (string) GetValue(IconBase64StrProperty); }
			set { SetValue(IconBase64StrProperty, value); }
		}

		public SmallWindowHeader() => InitializeComponent();

		private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
		{
			DependencyObject _obj = (DependencyObject) sender;
			Window _parentWindow = Window.GetWindow(_obj);

			// GetWindow yields null when the header is not inside a Window, so the press is then
			// ignored.
			if (_parentWindow == null)
			{
				return;
			}

			_parentWindow.DragMove();
		}
	}
}
