/*
 * Declares a hook callback that takes message parameters and a by-reference handled flag.
 */
using System;
using System.Windows.Forms;

namespace Common.API
{
    internal delegate int CustomHookHandler(IntPtr wParam, IntPtr lParam, ref bool handled);
}
