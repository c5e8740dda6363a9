/*
 * Confirmation dialog that clears any text selection in its rich text box whenever the window or
 * the box gains focus, leaving the clearing itself to WindowHelper.
 */
using System.Windows;
using Zenbetra.Outlook.WPF.Helpers;

namespace Zenbetra.Outlook.WPF.Views
{
    /// <summary>
    /// Interaction logic for ConfirmationMessageBox.xaml
    /// </summary>
    public partial class ConfirmationMessageBox : Window
    {
        public ConfirmationMessageBox()
        {
            InitializeComponent();
            richTextBox.GotFocus += RichTextBox_GotFocus;
            // GotFocus is a routed event that bubbles, so this window handler also runs when focus
            // lands on a child control.
            this.GotFocus += WarningMessageBox_GotFocus;
        }

        private void WarningMessageBox_GotFocus(object sender, RoutedEventArgs e)
        {
            WindowHelper.ClearSelectionOnRichTextBox(richTextBox);
        }

        private void RichTextBox_GotFocus(object sender, RoutedEventArgs e)
        {
            WindowHelper.ClearSelectionOnRichTextBox(richTextBox);
        }
    }
}
