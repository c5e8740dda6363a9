/*
 * A message window that turns posted commands into an event. PostCommand posts message 1034 with
 * the ServiceCommand in wParam and a caller value in lParam. When that message arrives, WndProc
 * raises OnPostCommand with the decoded command and lParam on the window's thread, and passes all
 * other messages to the base class.
 */
using System;
using System.Windows.Forms;
using Common.API;

namespace OutlookUtils
{
    internal enum ServiceCommand
    {
        GetRichText = 0,
        ShowList = 1,
        HideList = 2
    }

    internal class ServiceWindow: CustomWindow
    {
        object lockObj = new Object();
        uint messageID;

        internal uint MessageID
        {
            get 
            {
                return messageID;
            }
        }

        internal event Action<ServiceCommand, IntPtr> OnPostCommand;

        internal ServiceWindow(string className):base(className)
        {
            // Matches the existing note: WM_USER is 1024, plus 10 gives 1034.
            messageID = 1034; //WM_USER+10
        }

        protected override IntPtr WndProc(IntPtr hWnd, uint msg, IntPtr wParam, IntPtr lParam)
        {
            if (msg == messageID)
            {
                if (OnPostCommand != null)
                {
                    OnPostCommand((ServiceCommand)(int)wParam, lParam);
                }

                // The message is reported as handled even when no subscriber is attached.
                return IntPtr.Zero;
            }
            
            return base.WndProc(hWnd, msg, wParam, lParam);
        }

        internal void PostCommand(ServiceCommand cmd, IntPtr lParam)
        {
            lock(lockObj)
            {
                // PostMessage queues the message and returns without waiting, so the handler runs
                // later on the window's thread.
                WinAPI.PostMessage(Handle, (int)messageID, (IntPtr)(int)cmd, lParam);
            }                    
        }      
    }
}
