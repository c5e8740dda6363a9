/*
 * Abstract base for outgoing items, giving subclasses two protected constant names and a disposal
 * override that sets a private flag.
 */
using Microsoft.Office.Interop.Outlook;
using NLog;

namespace Zenbetra.Outlook.Objects
{
    public abstract class OutgoingItem : BaseItem
    {
        protected const string REPLY_TS_EMAIL_ID = "TSReplyEmailId";

        protected const string PR_IN_REPLY_TO_ID_W = "http://schemas.microsoft.com/mapi/proptag/0x1042001F";

        private bool _isDisposed;

        protected OutgoingItem(ILogger logger)
            : base(logger)
        {
        }

        protected override void Dispose(bool disposing)
        {
            // Base cleanup runs only on explicit disposal; the finalizer path skips it but still
            // marks the object disposed.
            if (disposing)
            {
                base.Dispose(disposing);
            }
            _isDisposed = true;
        }
    }
}
