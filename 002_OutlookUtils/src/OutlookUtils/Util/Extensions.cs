using System;
using System.Runtime.InteropServices;

namespace OutlookUtils.Util
{
    public static class Extensions
    {
        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        private static extern IntPtr SendMessage(IntPtr hWnd, uint msg, IntPtr wParam, IntPtr lParam);

        /// <summary>
        /// Sends the message to the window and waits for its result.
        /// </summary>
        public static int Send(this uint msg, IntPtr hWnd, IntPtr wParam, IntPtr lParam)
        {
            return (int)SendMessage(hWnd, msg, wParam, lParam).ToInt64();
        }
    }
}
