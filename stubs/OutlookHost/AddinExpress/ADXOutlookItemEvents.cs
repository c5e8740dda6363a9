// Stands in for Add-in Express's item and folder event classes (AddinExpress.MSO.ADXOutlookItemEvents and
// ADXOutlookItemsEvents): the add-in derives from them and overrides the Process…/Item… methods. A folder
// connection hooks the stand-in folder's Items events; an item connection is listed so that the stand-in
// Outlook runner can find the sinks of an item and call their Process… methods.
using System;
using System.Collections.Generic;
using System.Linq;
using Outlook = Microsoft.Office.Interop.Outlook;

namespace AddinExpress.MSO
{
    public enum ADXOlDefaultFolders
    {
        olFolderDeletedItems = 3,
        olFolderSentMail = 5
    }

    public abstract class ADXOutlookItemEvents : IDisposable
    {
        private static readonly List<ADXOutlookItemEvents> _connected = new List<ADXOutlookItemEvents>();

        protected ADXOutlookItemEvents(ADXAddinModule module)
        {
            Module = module;
        }

        public ADXAddinModule Module { get; }

        public object ItemObj { get; private set; }

        public bool IsConnected => ItemObj != null;

        /// <summary>The sinks now connected to the item (the same object, or the same message), for its events.</summary>
        public static ADXOutlookItemEvents[] SinksOf(object item)
        {
            lock (_connected)
            {
                return _connected.Where(s => ReferenceEquals(s.ItemObj, item) || (EntryIDOf(item) != null && EntryIDOf(item) == EntryIDOf(s.ItemObj))).ToArray();
            }
        }

        private static string EntryIDOf(object item) => (item as Outlook.MailItem)?.EntryID ?? (item as Outlook.MeetingItem)?.EntryID;

        /// <summary>
        /// The eventClassReleasesComObject flag is ignored here: disconnecting releases no COM
        /// object, whereas Add-in Express releases it when the flag is true.
        /// </summary>
        public bool ConnectTo(object anItem, bool eventClassReleasesComObject)
        {
            if (anItem == null)
            {
                return false;
            }
            RemoveConnection();
            ItemObj = anItem;
            lock (_connected)
            {
                _connected.Add(this);
            }
            return true;
        }

        public void RemoveConnection()
        {
            lock (_connected)
            {
                _connected.Remove(this);
            }
            ItemObj = null;
        }

        public void Dispose() => RemoveConnection();

        public virtual void ProcessAttachmentAdd(object attachment)
        {
        }

        public virtual void ProcessAttachmentRead(object attachment)
        {
        }

        public virtual void ProcessAttachmentRemove(object attachment)
        {
        }

        public virtual void ProcessBeforeAttachmentSave(object attachment, ADXCancelEventArgs e)
        {
        }

        public virtual void ProcessBeforeAttachmentAdd(object attachment, ADXCancelEventArgs e)
        {
        }

        public virtual void ProcessBeforeAttachmentPreview(object attachment, ADXCancelEventArgs e)
        {
        }

        public virtual void ProcessBeforeAttachmentRead(object attachment, ADXCancelEventArgs e)
        {
        }

        public virtual void ProcessBeforeAttachmentWriteToTempFile(object attachment, ADXCancelEventArgs e)
        {
        }

        public virtual void ProcessBeforeCheckNames(ADXCancelEventArgs e)
        {
        }

        public virtual void ProcessClose(ADXCancelEventArgs e)
        {
        }

        public virtual void ProcessOpen(ADXCancelEventArgs e)
        {
        }

        public virtual void ProcessSend(ADXCancelEventArgs e)
        {
        }

        public virtual void ProcessWrite(ADXCancelEventArgs e)
        {
        }

        public virtual void ProcessBeforeAutoSave(ADXCancelEventArgs e)
        {
        }

        public virtual void ProcessCustomAction(object action, object response, ADXCancelEventArgs e)
        {
        }

        public virtual void ProcessCustomPropertyChange(string name)
        {
        }

        public virtual void ProcessPropertyChange(string name)
        {
        }

        public virtual void ProcessForward(object forward, ADXCancelEventArgs e)
        {
        }

        public virtual void ProcessReply(object response, ADXCancelEventArgs e)
        {
        }

        public virtual void ProcessReplyAll(object response, ADXCancelEventArgs e)
        {
        }

        public virtual void ProcessRead()
        {
        }

        public virtual void ProcessUnload()
        {
        }

        public virtual void ProcessBeforeRead()
        {
        }

        public virtual void ProcessAfterWrite()
        {
        }

        public virtual void ProcessBeforeDelete(object item, ADXCancelEventArgs e)
        {
        }
    }

    public abstract class ADXOutlookItemsEvents : IDisposable
    {
        private Outlook.MAPIFolder _folder;

        protected ADXOutlookItemsEvents(ADXAddinModule module)
        {
            Module = module;
        }

        public ADXAddinModule Module { get; }

        /// <summary>Hooks the Items events of the session's default folder of that kind.</summary>
        public void ConnectTo(ADXOlDefaultFolders folderType, bool eventClassReleasesComObject)
        {
            // As in the item class, the release flag is ignored and no folder COM object is
            // released on disconnect.
            RemoveConnection();
            var app = (Outlook._Application)Module.HostApplication;
            _folder = app.Session.GetDefaultFolder((Outlook.OlDefaultFolders)(int)folderType);
            _folder.Items.ItemAdd += OnItemAdd;
            _folder.Items.ItemChange += OnItemChange;
            _folder.Items.ItemRemove += OnItemRemove;
        }

        public void RemoveConnection()
        {
            if (_folder == null)
            {
                return;
            }
            _folder.Items.ItemAdd -= OnItemAdd;
            _folder.Items.ItemChange -= OnItemChange;
            _folder.Items.ItemRemove -= OnItemRemove;
            _folder = null;
        }

        public void Dispose() => RemoveConnection();

        private void OnItemAdd(object item) => ItemAdd(item, _folder);

        private void OnItemChange(object item) => ItemChange(item, _folder);

        private void OnItemRemove() => ItemRemove(_folder);

        public virtual void ItemAdd(object item, object sourceFolder)
        {
        }

        public virtual void ItemChange(object item, object sourceFolder)
        {
        }

        public virtual void ItemRemove(object sourceFolder)
        {
        }

        /// <summary>
        /// Only ItemAdd, ItemChange and ItemRemove are wired in ConnectTo, so BeforeFolderMove and
        /// BeforeItemMove are never called by this class, whereas Add-in Express raises them from
        /// the folder's events.
        /// </summary>
        public virtual void BeforeFolderMove(object moveTo, object sourceFolder, ADXCancelEventArgs e)
        {
        }

        public virtual void BeforeItemMove(object item, object moveTo, object sourceFolder, ADXCancelEventArgs e)
        {
        }
    }
}
