// Stand-in for the rest of Outlook's MailItem and MeetingItem that the add-in calls, read from and written
// to the message in the in-memory store; Reply, ReplyAll, Forward and Delete deliver the item events to the
// item's connected event sinks as Outlook does, and may be cancelled by them.
using System;
using System.Linq;
using AddinExpress.MSO;
using Redemption;

namespace Microsoft.Office.Interop.Outlook
{
    public partial interface _MailItem
    {
    }

    public partial class MailItem : _MailItem
    {
        public string MessageClass => Message.MessageClass;

        public object Parent => MAPIFolder.Wrap(Message.Parent);

        public bool Sent => Message.Sent;

        public DateTime SentOn => Message.SentOn;

        public DateTime ReceivedTime => Message.ReceivedTime;

        public string HTMLBody
        {
            get => Message.HTMLBody;
            set => Message.HTMLBody = value;
        }

        public OlBodyFormat BodyFormat
        {
            get => (OlBodyFormat)Message.BodyFormat;
            set => Message.BodyFormat = (int)value;
        }

        public AddressEntry Sender => Message.Sender == null ? null : new AddressEntry(Message.Sender);

        public string SenderName => Message.SenderName;

        public string SenderEmailAddress => Message.SenderEmailAddress;

        public string SenderEmailType => Message.SenderEmailType;

        public string SentOnBehalfOfName => Message.SentOnBehalfOfName;

        public string ReceivedByName => Message.ReceivedByName;

        public Recipients Recipients => new Recipients(Message.Recipients);

        public Attachments Attachments => new Attachments(Message.Attachments, this);

        public PropertyAccessor PropertyAccessor => new PropertyAccessor(t => Message.Fields[t], (t, v) => Message.Fields[t] = v);

        public Account SendUsingAccount
        {
            get => Message.Account == null ? null : new Account(Message.Account);
            set => Message.Account = value?.RdoAccount;
        }

        /// <summary>Closes the item, saving it first with olSave.</summary>
        public void Close(OlInspectorClose SaveMode)
        {
            if (SaveMode == OlInspectorClose.olSave)
            {
                Save();
            }
        }

        /// <summary>Opens the item in an inspector of the running Outlook, which becomes the active window.</summary>
        public void Display(object Modal = null) => Host.Activate(GetInspector);

        /// <summary>The inspector showing the item (a new one when none is open).</summary>
        public Inspector GetInspector =>
            Host.Inspectors.List.FirstOrDefault(i => (i.CurrentItem as MailItem)?.EntryID == EntryID) ?? new Inspector(this);

        private static Application Host => (Application)ADXAddinModule.CurrentInstance.HostApplication;

        /// <summary>Sends the saved item: it goes to Sent Items (ItemAdd there follows).</summary>
        public void Send()
        {
            Save();
            Message.Send();
        }

        /// <summary>Moves the item to Deleted Items (deletes it for good when it is there), unless BeforeDelete is cancelled.</summary>
        public void Delete()
        {
            var e = new ADXCancelEventArgs();
            foreach (var sink in ADXOutlookItemEvents.SinksOf(this))
            {
                sink.ProcessBeforeDelete(this, e);
            }
            if (e.Cancel)
            {
                return;
            }
            var deleted = Message.Store.GetDefaultFolder(rdoDefaultFolders.olFolderDeletedItems);
            if (Message.Parent == deleted)
            {
                Message.Delete();
            }
            else
            {
                Message.Move(deleted);
            }
        }

        public object Move(MAPIFolder DestFldr) => MAPIFolder.WrapItem(Message.Move(DestFldr.Folder));

        public void SaveAs(string Path, object Type = null) => Message.SaveAs(Path, Type);

        public MailItem Reply() => Respond("RE: ", false, (sink, response, e) => sink.ProcessReply(response, e));

        public MailItem ReplyAll() => Respond("RE: ", true, (sink, response, e) => sink.ProcessReplyAll(response, e));

        public MailItem Forward() => Respond("FW: ", null, (sink, response, e) => sink.ProcessForward(response, e));

        /// <summary>
        /// Makes the response in Drafts: the prefixed subject, the original body, and as recipients the
        /// sender (and with all, the other recipients; none for a forward). The connected sinks hear of it
        /// and may cancel it, which discards it.
        /// </summary>
        private MailItem Respond(string prefix, bool? all, Action<ADXOutlookItemEvents, object, ADXCancelEventArgs> notify)
        {
            var drafts = Message.Store.GetDefaultFolder(rdoDefaultFolders.olFolderDrafts);
            var draft = drafts.Items.Add("IPM.Note");
            draft.Subject = prefix + Subject;
            draft.Body = Body;
            draft.Fields["http://schemas.microsoft.com/mapi/proptag/0x1042001F"] = Message.Fields["http://schemas.microsoft.com/mapi/proptag/0x1035001F"];
            if (all.HasValue && Message.Sender != null)
            {
                draft.Recipients.Add(Message.Sender.Address);
            }
            if (all == true)
            {
                foreach (var r in Message.Recipients.List.Where(r => r.AddressEntry != Message.Store.Profile?.CurrentUser))
                {
                    draft.Recipients.Add(r.Address).Type = r.Type;
                }
            }
            var response = new MailItem(draft);
            var e = new ADXCancelEventArgs();
            foreach (var sink in ADXOutlookItemEvents.SinksOf(this))
            {
                notify(sink, response, e);
            }
            if (e.Cancel)
            {
                draft.Delete();
                return null;
            }
            return response;
        }
    }

    public partial class MeetingItem
    {
        public string MessageClass => Message.MessageClass;

        public string SenderName => Message.SenderName;

        public string SenderEmailAddress => Message.SenderEmailAddress;

        public string HTMLBody => Message.HTMLBody;

        public OlBodyFormat BodyFormat => (OlBodyFormat)Message.BodyFormat;

        public Attachments Attachments => new Attachments(Message.Attachments, this);

        public PropertyAccessor PropertyAccessor => new PropertyAccessor(t => Message.Fields[t], (t, v) => Message.Fields[t] = v);

        public Account SendUsingAccount => Message.Account == null ? null : new Account(Message.Account);

        public object Parent => MAPIFolder.Wrap(Message.Parent);

        public bool Sent => Message.Sent;

        public Recipients Recipients => new Recipients(Message.Recipients);

        public void Save() => Message.Save();

        public AppointmentItem GetAssociatedAppointment(bool AddToCalendar)
        {
            var appointment = Message.GetAssociatedAppointment(AddToCalendar);
            return appointment == null ? null : new AppointmentItem(appointment);
        }
    }

    public partial class AppointmentItem
    {
        internal AppointmentItem(RDOAppointmentItem message)
        {
            Message = message;
        }

        internal RDOAppointmentItem Message { get; }

        public string EntryID => Message.EntryID;

        public string Subject => Message.Subject;
    }
}
