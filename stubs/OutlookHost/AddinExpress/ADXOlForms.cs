// Stands in for Add-in Express's Outlook form regions (AddinExpress.OL): the forms manager, its collection
// item that creates one form instance per Outlook window (the class named by FormClassName, from the owner
// add-in's assembly) unless ADXBeforeFormInstanceCreate cancels it, and the ADXOlForm base class.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using AddinExpress.MSO;
using Outlook = Microsoft.Office.Interop.Outlook;

namespace AddinExpress.OL
{
    /// <summary>
    /// These enums declare no members here, unlike Add-in Express's, so settings of these types
    /// hold only cast numbers or the default zero.
    /// </summary>
    public enum ADXOlCachingStrategy
    {
    }

    [Flags]
    public enum ADXOlExplorerItemTypes
    {
    }

    public enum ADXOlExplorerLayout
    {
    }

    [Flags]
    public enum ADXOlInspectorItemTypes
    {
    }

    public enum ADXOlInspectorLayout
    {
    }

    public enum ADXOlInspectorMode
    {
    }

    public enum ADXRegionBorderStyle
    {
    }

    public enum ADXOlSplitterBehavior
    {
        None = 0
    }

    public class BeforeFormInstanceCreateEventArgs : EventArgs
    {
        public BeforeFormInstanceCreateEventArgs(object explorerObj, object inspectorObj)
        {
            ExplorerObj = explorerObj;
            InspectorObj = inspectorObj;
        }

        public object ExplorerObj { get; }

        public object InspectorObj { get; }

        public bool Cancel { get; set; }
    }

    public class ErrorEventArgs : EventArgs
    {
        public ErrorEventArgs(Exception exception)
        {
            Exception = exception;
        }

        public Exception Exception { get; }

        public bool Handled { get; set; }
    }

    public delegate void ADXOlBeforeFormInstanceCreate_EventHandler(object sender, BeforeFormInstanceCreateEventArgs args);
    public delegate void ADXOlFormsManagerError_EventHandler(object sender, ErrorEventArgs args);

    public class ADXOlFormsManager : Component
    {
        public ADXOlFormsManager(IContainer container)
        {
            container?.Add(this);
            Items = new ADXOlFormsCollection(this);
        }

        public ADXOlFormsCollection Items { get; }

        public ADXAddinModule Owner { get; private set; }

        public event ADXOlBeforeFormInstanceCreate_EventHandler ADXBeforeFormInstanceCreate;

        public event ADXOlFormsManagerError_EventHandler OnError;

        public void SetOwner(ADXAddinModule owner) => Owner = owner;

        internal bool BeforeFormInstanceCreate(object explorer, object inspector)
        {
            var args = new BeforeFormInstanceCreateEventArgs(explorer, inspector);
            ADXBeforeFormInstanceCreate?.Invoke(this, args);
            return !args.Cancel;
        }

        /// <summary>An error in a form region goes to OnError; unhandled, it is thrown on.</summary>
        internal void RaiseError(Exception ex)
        {
            var args = new ErrorEventArgs(ex);
            OnError?.Invoke(this, args);
            if (!args.Handled)
            {
                throw ex;
            }
        }
    }

    public class ADXOlFormsCollection : Collection<ADXOlFormsCollectionItem>
    {
        private readonly ADXOlFormsManager _manager;

        internal ADXOlFormsCollection(ADXOlFormsManager manager)
        {
            _manager = manager;
        }

        protected override void InsertItem(int index, ADXOlFormsCollectionItem item)
        {
            item.Manager = _manager;
            base.InsertItem(index, item);
        }
    }

    public class ADXOlFormsCollectionItem : Component
    {
        private readonly List<ADXOlForm> _instances = new List<ADXOlForm>();

        public ADXOlFormsCollectionItem(IContainer container)
        {
            container?.Add(this);
        }

        internal ADXOlFormsManager Manager { get; set; }

        /// <summary>
        /// The caching strategy, item types, layouts, mode and border set on this item are only
        /// stored; ApplyTo creates a form for any window, whereas Add-in Express shows a region
        /// only where these settings match.
        /// </summary>
        public ADXOlCachingStrategy Cached { get; set; }

        public bool Enabled { get; set; } = true;

        public ADXOlExplorerItemTypes ExplorerItemTypes { get; set; }

        public ADXOlExplorerLayout ExplorerLayout { get; set; }

        public string FormClassName { get; set; }

        public ADXOlInspectorItemTypes InspectorItemTypes { get; set; }

        public ADXOlInspectorLayout InspectorLayout { get; set; }

        public ADXOlInspectorMode InspectorMode { get; set; }

        public bool IsHiddenStateAllowed { get; set; }

        public bool IsMinimizedStateAllowed { get; set; }

        public ADXRegionBorderStyle RegionBorder { get; set; }

        public ADXOlSplitterBehavior Splitter { get; set; }

        public int FormInstanceCount => _instances.Count;

        public ADXOlForm FormInstances(int index) => _instances[index];

        /// <summary>The form region shown in this Outlook window, or Nothing.</summary>
        public ADXOlForm GetForm(object window) => _instances.FirstOrDefault(f => ReferenceEquals(f.ExplorerObj ?? f.InspectorObj, window));

        /// <summary>The form region of the active window, or Nothing.</summary>
        public ADXOlForm GetCurrentForm()
        {
            var app = (Outlook._Application)Manager.Owner.HostApplication;
            return (ADXOlForm)GetForm(app.ActiveInspector()) ?? GetForm(app.ActiveExplorer());
        }

        /// <summary>Creates the form region in the window, unless there is one or ADXBeforeFormInstanceCreate cancels it.</summary>
        public void ApplyTo(object window)
        {
            if (!Enabled || window == null || GetForm(window) != null)
            {
                return;
            }
            var explorer = window as Outlook.Explorer;
            var inspector = window as Outlook.Inspector;
            if (!Manager.BeforeFormInstanceCreate(explorer, inspector))
            {
                return;
            }
            try
            {
                var owner = Manager.Owner;
                var form = (ADXOlForm)Activator.CreateInstance(owner.GetType().Assembly.GetType(FormClassName, true));
                form.Attach(this, owner, explorer, inspector);
                _instances.Add(form);
                // The form is never shown or embedded in the window here; only ADXBeforeFormShow
                // runs, while Add-in Express makes the form visible in its region.
                form.RaiseBeforeFormShow();
            }
            catch (Exception ex)
            {
                Manager.RaiseError(ex);
            }
        }
    }

    public class ADXPostMessageReceivedEventArgs : EventArgs
    {
        public ADXPostMessageReceivedEventArgs(IntPtr wParam)
        {
            WParam = wParam;
        }

        public IntPtr WParam { get; }
    }

    public class ADXFolderSwitchEventArgs : EventArgs
    {
    }

    public delegate void ADXPostMessageReceived_EventHandler(object sender, ADXPostMessageReceivedEventArgs e);
    public delegate void ADXFolderSwitch_EventHandler(object sender, ADXFolderSwitchEventArgs args);
    public delegate void ADXBeforeFormShow_EventHandler();

    /// <summary>A form region: a WinForms form shown in an Outlook explorer or inspector.</summary>
    public class ADXOlForm : Form
    {
        public ADXOlFormsCollectionItem Item { get; private set; }

        public ADXAddinModule AddinModule { get; private set; }

        public object OutlookAppObj => AddinModule?.HostApplication;

        public object ExplorerObj { get; private set; }

        public object InspectorObj { get; private set; }

        public IntPtr CurrentOutlookWindowHandle => AddinModule?.GetOutlookWindowHandle(ExplorerObj ?? InspectorObj) ?? IntPtr.Zero;

        public int DPI => (int)Math.Round(AutoScaleDimensions.Height > 0 ? 96f * CurrentAutoScaleDimensions.Height / AutoScaleDimensions.Height : 96f);

        public event ADXPostMessageReceived_EventHandler ADXPostMessageReceived;

        /// <summary>
        /// Nothing in this stub raises ADXFolderSwitch, whereas Add-in Express raises it when the
        /// explorer switches folders.
        /// </summary>
        public event ADXFolderSwitch_EventHandler ADXFolderSwitch;

        public event ADXBeforeFormShow_EventHandler ADXBeforeFormShow;

        internal void Attach(ADXOlFormsCollectionItem item, ADXAddinModule module, object explorer, object inspector)
        {
            Item = item; AddinModule = module; ExplorerObj = explorer; InspectorObj = inspector;
        }

        /// <summary>Delivers ADXPostMessageReceived later, on the UI thread, as a posted window message would.</summary>
        public void ADXPostMessage(IntPtr wParam, object lParam)
        {
            var context = SynchronizationContext.Current;
            var e = new ADXPostMessageReceivedEventArgs(wParam);
            // With no synchronization context on the calling thread the handlers run at once,
            // inside this call, whereas a real posted message always arrives later through the
            // message loop.
            if (context != null)
            {
                context.Post(_ => ADXPostMessageReceived?.Invoke(this, e), null);
            }
            else ADXPostMessageReceived?.Invoke(this, e);
        }

        public void RaiseBeforeFormShow() => ADXBeforeFormShow?.Invoke();
    }
}
