/*
 * Adds an attached Rtf string property to RichTextBox. Setting it, through SetRtf or a binding,
 * triggers OnRtfChanged, which loads the string as RTF into the box and then reapplies the box's
 * own font family to all the loaded text. Exceptions at each step are logged, not thrown.
 */
using System;
using System.IO;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Zenbetra.Outlook.WPF
{
    public class RichTextBoxBehavior
    {
        /// <summary>
        /// The change callback registered here turns a new string into visible content, while the
        /// property itself holds only the raw RTF text.
        /// </summary>
        public static readonly DependencyProperty RtfProperty = DependencyProperty.RegisterAttached("Rtf", typeof(string), typeof(RichTextBoxBehavior), new FrameworkPropertyMetadata(OnRtfChanged));

        [System.Windows.AttachedPropertyBrowsableForType(typeof(System.Windows.Controls.RichTextBox))]
        public static string GetRtf(RichTextBox d)
        {
            return (d.GetValue(RichTextBoxBehavior.RtfProperty) as string);
        }

        public static void SetRtf(RichTextBox d, string value)
        {
            try
            {
                d.SetValue(RichTextBoxBehavior.RtfProperty, value); 
            }
            catch (Exception ex)
            {
                Logger.Instance.Error(ex, "General error");
            }
         }

        private static void OnRtfChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            try
            {
                // Targets that are not a RichTextBox are ignored.
                RichTextBox rtb = d as RichTextBox;
                if (rtb != null)
                {
                    // Load the new RTF value into the rich text box
                    SetValue(rtb, e.NewValue as string);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.Error(ex, "General error while setting RTF");
            }
        }

        private static void SetValue(RichTextBox rtb, string document)
        {
            try
            {
                // The string is turned into UTF-8 bytes for Selection.Load. A null value makes
                // GetBytes throw, and the catch below logs it.
                var bytes = System.Text.Encoding.UTF8.GetBytes(document);
                using (var ms = new MemoryStream(bytes))
                {
                    // Load the flow document
                    ms.Position = 0;
                    // Selecting everything first makes Load replace the whole document instead of
                    // inserting at the caret.
                    rtb.SelectAll();
                    rtb.Selection.Load(ms, DataFormats.Rtf);
                    // The loaded RTF may carry its own fonts, so the control's FontFamily is
                    // applied to a fresh full selection to make all text use the box's font.
                    var oldFontFamily = rtb.FontFamily;
                    rtb.SelectAll();
                    rtb.Selection.ApplyPropertyValue(Control.FontFamilyProperty, oldFontFamily);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.Error(ex, "General error");
            }
        }
    }
}
