// Stands in for Add-in Express's ADXOutlookAppEvents (AddinExpress.MSO): the component that forwards
// Outlook's application, explorer and inspector events to the add-in. The stand-in Outlook runner raises
// them through the Raise… methods, in the order Outlook would; at Startup the component hooks the host's
// AdvancedSearch completion and passes it on, on the thread Outlook started on.
using System;
using System.ComponentModel;
using System.Threading;
using Outlook = Microsoft.Office.Interop.Outlook;

namespace AddinExpress.MSO
{
    public class ADXCancelEventArgs : EventArgs
    {
        public bool Cancel { get; set; }
    }

    public class ADXOlItemSendEventArgs : ADXCancelEventArgs
    {
        public ADXOlItemSendEventArgs(object item)
        {
            Item = item;
        }

        public object Item { get; }
    }

    public delegate void ADXOlItemSend_EventHandler(object sender, ADXOlItemSendEventArgs e);
    public delegate void ADXOlNewMailEx_EventHandler(object sender, string entryIDCollection);
    public delegate void ADXOlInspector_EventHandler(object sender, object inspector, string folderName);
    public delegate void ADXOlExplorer_EventHandler(object sender, object explorer);
    public delegate void ADXOlInlineResponseEx_EventHandler(object sender, object itemObject, object sourceObject);
    public delegate void ADXOlInlineResponseCloseEx_EventHandler(object sender, object sourceObject);
    public delegate void ADXOlSearch_EventHandler(object sender, object hostObj);

    public class ADXOutlookAppEvents : Component
    {
        public ADXOutlookAppEvents(IContainer container)
        {
            container?.Add(this);
        }

        private bool _searchHooked;

        /// <summary>Events go to the handlers only while Enabled.</summary>
        public bool Enabled { get; set; } = true;

        public HandledOutlookEvents HandleEvents { get; set; }

        public class HandledOutlookEvents
        {
            public HandledOutlookEvents(bool handleItemEvents, bool handleFolderEvents)
            {
            }
        }

        public event EventHandler Startup;

        public event EventHandler Quit;

        public event ADXOlItemSend_EventHandler ItemSend;

        public event ADXOlNewMailEx_EventHandler NewMailEx;

        public event ADXOlInspector_EventHandler InspectorActivate;

        public event ADXOlInspector_EventHandler InspectorClose;

        public event ADXOlExplorer_EventHandler ExplorerActivate;

        public event ADXOlExplorer_EventHandler ExplorerSelectionChange;

        public event ADXOlExplorer_EventHandler ExplorerFolderSwitch;

        /// <summary>
        /// No Raise method exists here for ExplorerClose, the inline-response events or
        /// AdvancedSearchStopped, so their handlers never run in the stub, unlike under Add-in
        /// Express.
        /// </summary>
        public event ADXOlExplorer_EventHandler ExplorerClose;

        public event ADXOlInlineResponseEx_EventHandler ExplorerInlineResponseEx;

        public event ADXOlInlineResponseCloseEx_EventHandler ExplorerInlineResponseCloseEx;

        public event ADXOlSearch_EventHandler AdvancedSearchComplete;

        public event ADXOlSearch_EventHandler AdvancedSearchStopped;

        public void RaiseStartup()
        {
            // The search hook is made only if the host application is set when Startup is raised;
            // otherwise AdvancedSearchComplete never fires here, unlike in Add-in Express.
            if (ADXAddinModule.CurrentInstance?.HostApplication is Outlook.Application app && !_searchHooked)
            {
                var context = SynchronizationContext.Current;
                app.SearchComplete += search =>
                {
                    // With no synchronization context at Startup the event runs on whatever thread
                    // completes the search, whereas Outlook raises it on its main thread.
                    if (context != null)
                    {
                        context.Post(_ => RaiseAdvancedSearchComplete(search), null);
                    }
                    else
                    {
                        RaiseAdvancedSearchComplete(search);
                    }
                };
                _searchHooked = true;
            }
            if (Enabled)
            {
                Startup?.Invoke(this, EventArgs.Empty);
            }
        }

        public void RaiseQuit()
        {
            if (Enabled)
            {
                Quit?.Invoke(this, EventArgs.Empty);
            }
        }

        /// <summary>Returns True when a handler cancelled the send.</summary>
        public bool RaiseItemSend(object item)
        {
            var e = new ADXOlItemSendEventArgs(item);
            if (Enabled)
            {
                ItemSend?.Invoke(this, e);
            }
            return e.Cancel;
        }

        public void RaiseNewMailEx(string entryIDCollection)
        {
            if (Enabled)
            {
                NewMailEx?.Invoke(this, entryIDCollection);
            }
        }

        public void RaiseInspectorActivate(object inspector, string folderName)
        {
            if (Enabled)
            {
                InspectorActivate?.Invoke(this, inspector, folderName);
            }
        }

        public void RaiseInspectorClose(object inspector, string folderName)
        {
            if (Enabled)
            {
                InspectorClose?.Invoke(this, inspector, folderName);
            }
        }

        public void RaiseExplorerActivate(object explorer)
        {
            if (Enabled)
            {
                ExplorerActivate?.Invoke(this, explorer);
            }
        }

        public void RaiseExplorerSelectionChange(object explorer)
        {
            if (Enabled)
            {
                ExplorerSelectionChange?.Invoke(this, explorer);
            }
        }

        public void RaiseExplorerFolderSwitch(object explorer)
        {
            if (Enabled)
            {
                ExplorerFolderSwitch?.Invoke(this, explorer);
            }
        }

        public void RaiseAdvancedSearchComplete(object search)
        {
            if (Enabled)
            {
                AdvancedSearchComplete?.Invoke(this, search);
            }
        }
    }
}
