/*
 * A read-only rich text box for showing message text, with the arrow cursor, shortcuts disabled
 * and the medium Apercu font. After every window message it hides the caret and clears the
 * selection length.
 */
using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace Zenbetra.Windows.Forms
{
    public class RichTextMessageBox : RichTextBox
    {
        public RichTextMessageBox()
        {
            if (!DesignMode)
            {
                Cursor = Cursors.Arrow;
                ReadOnly = true;
                ShortcutsEnabled = false;
                Font = new System.Drawing.Font(Fonts.Instance.ApprecuMedium, 10f);
            }
        }
        [DllImport("user32.dll")]
        private static extern bool HideCaret(IntPtr hWnd);
        /// <summary>
        /// Set while the caret update runs, because changing SelectionLength sends more messages
        /// through WndProc and would otherwise recurse.
        /// </summary>
        private bool inCaretUpdate;
        protected override void WndProc(ref System.Windows.Forms.Message m)
        {
            base.WndProc(ref m);
            if (!inCaretUpdate && Handle != IntPtr.Zero && !DesignMode)
            {
                inCaretUpdate = true;
                try
                {
                    HideCaret(Handle);
                    SelectionLength = 0;
                }
                finally
                {
                    inCaretUpdate = false;
                }
            }
        }
        public override System.Drawing.Size GetPreferredSize(System.Drawing.Size proposedSize)
        {
            return base.GetPreferredSize(proposedSize);
        }
    }
}
