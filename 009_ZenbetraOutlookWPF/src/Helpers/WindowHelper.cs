using System.Windows.Controls;

namespace Zenbetra.Outlook.WPF.Helpers
{
    public static class WindowHelper
    {
        /// <summary>
        /// Collapses the selection to the start of the document, undoing the select-all that
        /// loading RTF leaves behind.
        /// </summary>
        public static void ClearSelectionOnRichTextBox(RichTextBox richTextBox)
        {
            richTextBox.Selection.Select(richTextBox.Document.ContentStart, richTextBox.Document.ContentStart);
        }
    }
}
