/*
 * Warning dialog whose rich text box loses any selection when the window or the box gains focus.
 * Clicked hyperlinks are opened through Process.Start, and failures are logged rather than thrown.
 */
using System;
using System.Diagnostics;
using System.Windows;
using System.Windows.Documents;
using Zenbetra.Outlook.WPF.Helpers;
using Zenbetra.Outlook.WPF.ViewModels;

namespace Zenbetra.Outlook.WPF
{
    /// <summary>
    /// Interaction logic for WarningMessageBox.xaml
    /// </summary>
    public partial class WarningMessageBox : Window
    {
        public WarningMessageBox()
        {
            InitializeComponent();
            richTextBox.GotFocus += RichTextBox_GotFocus;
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

        private void richTextBox_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Only clicks whose original source is a Hyperlink open anything, and other
                // sources are ignored.
                Hyperlink hyperlink = e.OriginalSource as Hyperlink;
                if (hyperlink != null)
                {
                    // A hyperlink without a NavigateUri throws here on the null value, and the
                    // catch logs that error.
                    Process.Start(hyperlink.NavigateUri.ToString());
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.Error(ex, "An exception was thrown while trying to extract the link URL clicked.");
            }
        }
    }
}
