/*
 * A flat, non-focusable button with a near-white face and red text and border. Only its text color
 * changes to show hover and press, and its Form default-button behavior is switched off. The
 * constructor sets the fixed palette once, and each event override swaps ForeColor before passing
 * the event to the base Button.
 */
using System;
using System.Drawing;
using System.Drawing.Text;
using System.Windows.Forms;
namespace Zenbetra.Windows.Forms
{
    public class AcceptButton : Button
    {
        /// <summary>
        /// The regular and hover backgrounds hold the same value, so hovering leaves the background
        /// unchanged and only the click color differs.
        /// </summary>
        private Color _backgroundColorRegular;
        private Color _backgroundColorHover;
        private Color _backgroundColorClick;
        public AcceptButton()
        {
            _backgroundColorRegular = Color.FromArgb(250, 250, 250);
            _backgroundColorHover = Color.FromArgb(250, 250, 250);
            _backgroundColorClick = Color.FromArgb(238, 218, 221);
            FlatStyle = FlatStyle.Flat;
            BackColor = _backgroundColorRegular;
            FlatAppearance.CheckedBackColor = BackColor;
            FlatAppearance.MouseOverBackColor = _backgroundColorHover;
            FlatAppearance.MouseDownBackColor = _backgroundColorClick;
            FlatAppearance.BorderColor = Color.FromArgb(233, 49, 82);
            Font = new System.Drawing.Font(Fonts.Instance.ApprecuRegular, 10f);
            ForeColor = Color.FromArgb(233, 49, 82);
            // With Selectable off, the button cannot receive focus by click or tab.
            SetStyle(ControlStyles.Selectable, false);
        }
        protected override void OnMouseEnter(EventArgs e)
        {
            // The text turns a lighter red while the pointer is over the button, and OnMouseLeave
            // restores the base red.
            ForeColor = Color.FromArgb(235, 120, 140);
            base.OnMouseEnter(e);
        }
        protected override void OnMouseLeave(EventArgs e)
        {
            ForeColor = Color.FromArgb(233, 49, 82);
            base.OnMouseLeave(e);
        }
        protected override void OnKeyDown(KeyEventArgs kevent)
        {
            ForeColor = Color.FromArgb(233, 49, 82);
            base.OnKeyDown(kevent);
        }
        protected override void OnKeyUp(KeyEventArgs kevent)
        {
            ForeColor = Color.FromArgb(233, 49, 82);
            base.OnKeyUp(kevent);
        }
        protected override void OnMouseDown(MouseEventArgs mevent)
        {
            // Pressing returns the text to the base red, and release goes back to the lighter
            // hover tone because the pointer is usually still over the button.
            ForeColor = Color.FromArgb(233, 49, 82);
            base.OnMouseDown(mevent);
        }
        protected override void OnMouseUp(MouseEventArgs mevent)
        {
            ForeColor = Color.FromArgb(235, 120, 140);
            base.OnMouseUp(mevent);
        }
        public override void NotifyDefault(bool value)
        {
            // Override the base class to ignore the "default" state,
            // telling the Form we don't want to get the DialogResult
            // keypress.
            base.NotifyDefault(false);
        }
    }
}
