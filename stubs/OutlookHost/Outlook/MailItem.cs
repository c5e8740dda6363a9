// Stand-in for Outlook's MailItem and MeetingItem: an opened message of the in-memory store. Subject and
// Body edits stay on the open item until Save(), as in an open Outlook item; the rest reads the message.
using Redemption;

namespace Microsoft.Office.Interop.Outlook
{
    public partial class MailItem
    {
        private string _subject;
        private string _body;

        internal MailItem(RDOMail message)
        {
            Message = message;
            UserProperties = new UserProperties(message.UserProperties);
        }

        internal RDOMail Message { get; }

        public string EntryID => Message.EntryID;

        public string Subject
        {
            get => _subject ?? Message.Subject;
            set => _subject = value;
        }

        public string Body
        {
            get => _body ?? Message.Body;
            set => _body = value;
        }

        public UserProperties UserProperties { get; }

        public void Save()
        {
            Message.Subject = Subject;
            Message.Body = Body;
            _subject = _body = null;
            Message.Save();
        }
    }

    public partial class MeetingItem
    {
        internal MeetingItem(RDOMeetingItem message)
        {
            Message = message;
            UserProperties = new UserProperties(message.UserProperties);
        }

        internal RDOMeetingItem Message { get; }

        public string EntryID => Message.EntryID;

        public string Subject => Message.Subject;

        public string Body => Message.Body;

        public UserProperties UserProperties { get; }
    }
}
