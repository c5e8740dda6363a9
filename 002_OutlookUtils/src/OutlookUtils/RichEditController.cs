using System;
using System.Windows.Forms;
using Common.API;

namespace OutlookUtils
{
    /// <summary>
    /// Watches the keyboard of the thread that creates it (the host's UI thread). After each key in
    /// the focused RichEdit field the text typed after the last recipient is read back through the
    /// service window, once the control has taken the key. While that text is not empty the list of
    /// suggested contacts counts as shown, and its navigation keys are offered to RedirectKey.
    /// </summary>
    public class RichEditController
    {
        int hostVersion;
        ServiceWindow serviceWindow;
        // Kept in a field so the collector does not free the callback while the hook is set.
        WinAPI.HookProc hookProc;
        IntPtr hook;
        IntPtr fieldHandle;
        bool listShown;

        /// <summary>
        /// Raised for Up, Down, PageUp, PageDown, Enter and Escape while the list is shown. A handler
        /// sets Handled to swallow the key, or sets a control to receive it instead of the field.
        /// </summary>
        public event RedirectKeyHandler RedirectKey;

        public RichEditController(int hostMajorVersion)
        {
            hostVersion = hostMajorVersion;
            // The inspector's RichEdit fields, the hook and the service window exist only under
            // Windows; elsewhere (Mono on Linux) there is nothing to watch.
            if (Environment.OSVersion.Platform != PlatformID.Win32NT)
            {
                return;
            }
            serviceWindow = new ServiceWindow(typeof(RichEditController).FullName);
            serviceWindow.OnPostCommand += OnPostCommand;
            CustomHookHandler handler = OnKey;
            hookProc = (code, wParam, lParam) =>
            {
                bool handled = false;
                int result = code >= 0 ? handler(wParam, lParam, ref handled) : 0;
                return handled ? (IntPtr)result : WinAPI.CallNextHookEx(hook, code, wParam, lParam);
            };
            hook = WinAPI.SetWindowsHookEx(WinAPI.WH_KEYBOARD, hookProc, IntPtr.Zero, WinAPI.GetCurrentThreadId());
        }

        private int OnKey(IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            IntPtr focus = WinAPI.GetFocus();
            if (focus != fieldHandle)
            {
                fieldHandle = focus;
                listShown = false;
            }

            // Bit 31 of lParam is set when the key is released.
            bool keyDown = (lParam.ToInt64() & 0x80000000) == 0;
            Keys key = (Keys)wParam.ToInt32();
            if (listShown && keyDown && RedirectKey != null && (key == Keys.Up || key == Keys.Down || key == Keys.PageUp || key == Keys.PageDown || key == Keys.Enter || key == Keys.Escape))
            {
                var keyArgs = new KeyEventArgs(key | Control.ModifierKeys);
                Control redirectControl = null;
                RedirectKey(keyArgs, ref redirectControl);
                if (redirectControl != null)
                {
                    WinAPI.PostMessage(redirectControl.Handle, WinAPI.WM_KEYDOWN, wParam, lParam);
                }
                if (key == Keys.Escape)
                {
                    serviceWindow.PostCommand(ServiceCommand.HideList, focus);
                }
                handled = keyArgs.Handled || redirectControl != null;
                return 1;
            }

            if (!keyDown)
            {
                serviceWindow.PostCommand(ServiceCommand.GetRichText, focus);
            }
            return 0;
        }

        private void OnPostCommand(ServiceCommand command, IntPtr lParam)
        {
            switch (command)
            {
                case ServiceCommand.GetRichText:
                    if (lParam == fieldHandle)
                    {
                        // A new field each time, since RichEditField keeps the text it read first.
                        var field = new RichEditField(lParam, hostVersion);
                        serviceWindow.PostCommand(string.IsNullOrEmpty(field.ContentEx) ? ServiceCommand.HideList : ServiceCommand.ShowList, lParam);
                    }
                    break;
                case ServiceCommand.ShowList:
                    listShown = lParam == fieldHandle;
                    break;
                case ServiceCommand.HideList:
                    listShown = false;
                    break;
            }
        }
    }
}
