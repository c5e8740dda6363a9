/*
 * Window header control that exposes left and right icon strings as bindable dependency
 * properties. Its mouse-down handler drags the window that hosts it.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Zenbetra.Outlook.WPF.Views.Common
{
	public partial class WindowHeader
	{
		public static readonly DependencyProperty IconBase64StrProperty = DependencyProperty.Register("IconBase64Str", typeof(string), typeof(WindowHeader), new PropertyMetadata(string.Empty));
		/// <summary>
		/// This is registered like the left icon with an empty-string default, and each property
		/// keeps its own value.
		/// </summary>
		public static readonly DependencyProperty RightIconBase64StrProperty = DependencyProperty.Register("RightIconBase64Str", typeof(string), typeof(WindowHeader), new PropertyMetadata(string.Empty));

		public string IconBase64Str
		{
			get { return (string) GetValue(IconBase64StrProperty); }
			set { SetValue(IconBase64StrProperty, value); }
		}

		public string RightIconBase64Str
		{
			get { return (string) GetValue(RightIconBase64StrProperty); }
			set { SetValue(RightIconBase64StrProperty, value); }
		}

		public WindowHeader() => InitializeComponent();

		private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
		{
			DependencyObject _obj = (DependencyObject) sender;
			Window _parentWindow = Window.GetWindow(_obj);

			// When the header sits outside any Window, GetWindow returns null and DragMove is not
			// attempted.
			if (_parentWindow == null)
			{
				return;
			}

			_parentWindow.DragMove();
		}
	}
}
