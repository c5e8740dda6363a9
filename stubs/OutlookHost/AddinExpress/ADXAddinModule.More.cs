// Stand-in for the rest of Add-in Express's ADXAddinModule that the add-in uses: the host's version and
// bitness, the module's settings, its events (raised by the stand-in Outlook runner through the Raise…
// methods, in the host's order), and SendMessage, which posts a message to the module's own thread and
// delivers it there as OnSendMessage, as the module's hidden window would.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Threading;

namespace AddinExpress.MSO
{
    [Flags]
    public enum ADXOfficeHostApp
    {
        ohaOutlook = 4
    }

    public enum OutlookShutdownBehavior
    {
        CatchQuitEvent = 1
    }

    public class ADXSendMessageEventArgs : EventArgs
    {
        public ADXSendMessageEventArgs(int message)
        {
            Message = message;
        }

        public int Message { get; }
    }

    public class ADXErrorEventArgs : EventArgs
    {
        public ADXErrorEventArgs(Exception error)
        {
            ADXError = error;
        }

        public Exception ADXError { get; }

        public bool Handled { get; set; }
    }

    public delegate void ADXSendMessage_EventHandler(object sender, ADXSendMessageEventArgs e);
    public delegate void ADXRibbonBeforeLoad_EventHandler(object sender, ADXRibbonBeforeLoadEventArgs e);
    public delegate void ADXRibbonBeforeCreate_EventHandler(object sender, string ribbonId);
    public delegate void ADXError_EventHandler(ADXErrorEventArgs e);

    public partial class ADXAddinModule : Component
    {
        private static readonly HashSet<Type> _registered = new HashSet<Type>();
        private static readonly ConditionalWeakTable<object, object> _windowHandles = new ConditionalWeakTable<object, object>();
        private static int _lastHandle = 0x10000;
        private SynchronizationContext _hostContext;

        public string HostVersion { get; set; } = "16.0.0.0";

        public int HostMajorVersion => new Version(HostVersion).Major;

        /// <summary>32 or 64, the host's bitness.</summary>
        public int HostBitness { get; set; } = 64;

        public OutlookShutdownBehavior OutlookShutdownBehavior { get; set; } = OutlookShutdownBehavior.CatchQuitEvent;

        public string AddinName { get; set; }

        public string Description { get; set; }

        public bool DisplayAlerts { get; set; }

        public bool RegisterForAllUsers { get; set; }

        public ADXOfficeHostApp SupportedApps { get; set; }

        public bool UnmanagedHooks { get; set; }

        public event EventHandler AddinInitialize;
        public event EventHandler AddinStartupComplete;
        public event EventHandler AddinBeginShutdown;
        public event ADXRibbonBeforeLoad_EventHandler OnRibbonBeforeLoad;
        public event ADXRibbonBeforeCreate_EventHandler OnRibbonBeforeCreate;
        public event ADXError_EventHandler OnError;
        public event ADXSendMessage_EventHandler OnSendMessage;

        public static void ADXRegister(Type t)
        {
            lock (_registered)
            {
                _registered.Add(t);
            }
        }

        public static void ADXUnregister(Type t)
        {
            lock (_registered)
            {
                _registered.Remove(t);
            }
        }

        public virtual IContainer GetContainer() => Container;

        public virtual void UninstallControls()
        {
        }

        /// <summary>A window handle of an Outlook window object (Explorer or Inspector): the same one for the same window.</summary>
        public IntPtr GetOutlookWindowHandle(object window)
        {
            if (window == null)
            {
                return IntPtr.Zero;
            }
            return (IntPtr)_windowHandles.GetValue(window, _ => (IntPtr)Interlocked.Increment(ref _lastHandle));
        }

        public void SendMessage(int message) => SendMessage(message, IntPtr.Zero, IntPtr.Zero);

        /// <summary>Posts the message; OnSendMessage gets it later on the host's thread (at once when there is no message loop).</summary>
        public void SendMessage(int message, IntPtr wParam, IntPtr lParam = default(IntPtr))
        {
            var e = new ADXSendMessageEventArgs(message);
            var context = _hostContext;
            if (context != null)
            {
                context.Post(_ => OnSendMessage?.Invoke(this, e), null);
            }
            else
            {
                OnSendMessage?.Invoke(this, e);
            }
        }

        /// <summary>Called by the host on its UI thread: that thread's message loop then delivers SendMessage.</summary>
        public void RaiseAddinInitialize()
        {
            _hostContext = SynchronizationContext.Current;
            AddinInitialize?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>Returns the ribbon XML as the handlers left it.</summary>
        public string RaiseRibbonBeforeLoad(string ribbonId, string xml)
        {
            var e = new ADXRibbonBeforeLoadEventArgs(xml);
            OnRibbonBeforeLoad?.Invoke(this, e);
            return e.Xml;
        }

        public void RaiseRibbonBeforeCreate(string ribbonId) => OnRibbonBeforeCreate?.Invoke(this, ribbonId);

        public void RaiseAddinStartupComplete() => AddinStartupComplete?.Invoke(this, EventArgs.Empty);

        public void RaiseAddinBeginShutdown() => AddinBeginShutdown?.Invoke(this, EventArgs.Empty);

        /// <summary>Returns True when a handler handled the error.</summary>
        public bool RaiseError(Exception error)
        {
            var e = new ADXErrorEventArgs(error);
            OnError?.Invoke(e);
            return e.Handled;
        }
    }
}
