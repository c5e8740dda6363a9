/*
 * A flat, non-focusable blue button with white text whose border lightens while it is pressed by
 * key or mouse and returns on release. The constructor fixes the palette and font. Each press and
 * release override changes only FlatAppearance.BorderColor and then calls the base handler.
 */
using System.Drawing;
using System.Drawing.Text;
using System.Windows.Forms;
namespace Zenbetra.Windows.Forms
{
    public class CancelButton : Button
    {
        public CancelButton()
        {
            FlatStyle = FlatStyle.Flat;
            BackColor = Color.FromArgb(51, 149, 255);
            // The checked state uses the same blue as the normal face, so checking the button
            // leaves it looking unchanged.
            FlatAppearance.CheckedBackColor = BackColor;
            FlatAppearance.MouseOverBackColor = Color.FromArgb(102, 175, 205);
            FlatAppearance.MouseDownBackColor = Color.FromArgb(153, 202, 255);
            FlatAppearance.BorderColor = Color.FromArgb(0, 122, 255);
            ForeColor = Color.White;
            Font = new System.Drawing.Font(Fonts.Instance.ApprecuRegular, 10f);
            SetStyle(ControlStyles.Selectable, false);
        }
        protected override void OnKeyDown(KeyEventArgs kevent)
        {
            // Key and mouse presses both set the same lighter border, and both releases restore
            // the original, so the two inputs look alike.
            FlatAppearance.BorderColor = Color.FromArgb(61, 154, 255);
            base.OnKeyDown(kevent);
        }
        protected override void OnKeyUp(KeyEventArgs kevent)
        {
            FlatAppearance.BorderColor = Color.FromArgb(0, 122, 255);
            base.OnKeyUp(kevent);
        }
        protected override void OnMouseDown(MouseEventArgs mevent)
        {
            FlatAppearance.BorderColor = Color.FromArgb(61, 154, 255);
            base.OnMouseDown(mevent);
        }
        protected override void OnMouseUp(MouseEventArgs mevent)
        {
            FlatAppearance.BorderColor = Color.FromArgb(0, 122, 255);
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
