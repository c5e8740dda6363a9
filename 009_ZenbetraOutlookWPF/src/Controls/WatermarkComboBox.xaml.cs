/*
 * Extends ComboBox with a bindable WatermarkText string and a read-only HasText flag, which the
 * control sets to true when an item becomes selected.
 */
using System.Windows;
using System.Windows.Controls;

namespace Zenbetra.Outlook.WPF.Controls
{
    public class WatermarkComboBox : ComboBox
    {
        public static readonly DependencyProperty WatermarkTextProperty
            = DependencyProperty.Register("WatermarkText", typeof(string),
                                          typeof(WatermarkComboBox));

        /// <summary>
        /// Registered read-only, so outside code can read HasText but only this class can set it,
        /// through this key.
        /// </summary>
        public static readonly DependencyPropertyKey HasTextPropertyKey
            = DependencyProperty.RegisterReadOnly("HasText", typeof(bool),
                                                  typeof(WatermarkComboBox),
                                                  new PropertyMetadata());

        public static readonly DependencyProperty HasTextProperty
            = HasTextPropertyKey.DependencyProperty;


        /// <summary>
        /// Points DefaultStyleKey at this type so WPF looks up a style keyed to WatermarkComboBox
        /// instead of reusing the plain ComboBox style.
        /// </summary>
        static WatermarkComboBox()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(WatermarkComboBox),
                                                     new FrameworkPropertyMetadata(typeof(WatermarkComboBox)));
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

        protected override void OnSelectionChanged(SelectionChangedEventArgs e)
        {
            base.OnSelectionChanged(e);

            // SelectedIndex is -1 when nothing is selected, and then HasText keeps its current
            // value rather than being set to false.
            if (SelectedIndex >= 0)
            {
                HasText = true;
            }
        }
    }
}
