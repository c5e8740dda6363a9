/*
 * Footer control. The ContentProperty attribute sends child content written in XAML into
 * InnerContent.
 */
#region

using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

#endregion

namespace Zenbetra.Outlook.WPF.Views.Common
{
	[ContentProperty("InnerContent")]
	public partial class WindowFooter
	{
		/// <summary>
		/// Until content is given, InnerContent reads as the boxed integer 0 from this metadata.
		/// </summary>
		public static readonly DependencyProperty InnerContentProperty = DependencyProperty.Register("InnerContent", typeof(object), typeof(WindowFooter), new PropertyMetadata(0));

		/// <summary>
		///     This property will contain all the
		///     fomatting from the view
		/// </summary>
		public object InnerContent
		{
			get => GetValue(InnerContentProperty);
			set => SetValue(InnerContentProperty, value);
		}

		public WindowFooter() => InitializeComponent();
	}
}
