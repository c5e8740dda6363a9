/*
 * Keeps placeholder text in WatermarkText and a read-only HasText flag that follows Text, so a
 * style can show the placeholder only while the box is empty.
 */
using System.Windows;
using System.Windows.Controls;

namespace Zenbetra.WPF.Components
{
    /// <summary>
    /// Text box with placeholder text and a read-only HasText flag for its template to use.
    /// </summary>
    public class WatermarkTextBox : TextBox
    {
        public static readonly DependencyProperty WatermarkTextProperty
            = DependencyProperty.Register("WatermarkText", typeof(string),
                                          typeof(WatermarkTextBox));

        /// <summary>
        /// Writing HasText needs this key, which stays with the private setter. Bindings and
        /// triggers read the public HasTextProperty. The default of false matches an empty box.
        /// </summary>
        public static readonly DependencyPropertyKey HasTextPropertyKey
            = DependencyProperty.RegisterReadOnly("HasText", typeof(bool),
                                                  typeof(WatermarkTextBox),
                                                  new PropertyMetadata());

        public static readonly DependencyProperty HasTextProperty
            = HasTextPropertyKey.DependencyProperty;


        static WatermarkTextBox()
        {
            // WPF then looks for a style keyed to WatermarkTextBox instead of using TextBox's.
            DefaultStyleKeyProperty.OverrideMetadata(typeof(WatermarkTextBox),
                                                     new FrameworkPropertyMetadata(typeof(WatermarkTextBox)));
        }

        public string WatermarkText
        {
            get { return (string)GetValue(WatermarkTextProperty); }
            set { SetValue(WatermarkTextProperty, value); }
        }

        public bool HasText
        {
            get { return (bool)GetValue(HasTextProperty); }
            private set { SetValue(HasTextPropertyKey, value); }
        }

        protected override void OnTextChanged(TextChangedEventArgs e)
        {
            base.OnTextChanged(e);

            // Null and empty text both count as no text.
            HasText = !string.IsNullOrEmpty(Text);
        }
    }
}
