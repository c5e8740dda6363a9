/*
 * Tests of the Mail wrapper over mails created in throwaway Redemption stores of the shared
 * Outlook host. Mail is built either over an RDOMail or over an Outlook MailItem opened by entry
 * id. The checks cover subject, body, reply-to and a user property read through the wrapper,
 * subject-prefix classification into reply, forward and new_email, and retrying OomBackingSource
 * after a failure on another thread.
 */
using System;
using System.Threading;
using Microsoft.Office.Interop.Outlook;
using Redemption;
using Xunit;
using Zenbetra.Outlook.Objects;

namespace Zenbetra.Tests.MAPI
{
    /// <summary>
    /// Shares the single MapiHostFixture with MapiManagerTests; xUnit runs classes in one
    /// collection one at a time, which the static MAPIManager needs.
    /// </summary>
    [Collection("MAPIManager")]
    public class MailTests
    {
        /// <summary>
        /// A MAPI property tag in the named-property URL form used by Fields; NewMail stores a
        /// value under it, and Mail.ReplyTo is expected to return that value.
        /// </summary>
        private const string ReplyToTag = "http://schemas.microsoft.com/mapi/proptag/0x1042001F";

        private readonly MapiHostFixture _host;

        public MailTests(MapiHostFixture host)
        {
            _host = host;
        }

        /// <summary>
        /// Each mail gets its own new store, so no test sees another's mails; Save must come last
        /// so the subject, body, user property and field are stored before Mail reads them.
        /// </summary>
        private RDOMail NewMail(string subject)
        {
            var store = _host.NewStore();
            var mail = store.GetDefaultFolder(rdoDefaultFolders.olFolderInbox).Items.Add();
            mail.Subject = subject;
            mail.Body = "body of " + subject;
            mail.UserProperties.Add("TSReplyEmailId", rdoUserPropertyType.olText).Value = "ts-42";
            mail.Fields[ReplyToTag] = "<parent@example.test>";
            mail.Save();
            return mail;
        }

        [Fact]
        public void Mail_OverAnRdoMail_ReadsItAndOpensTheOutlookItem()
        {
            var rdoMail = NewMail("RE: budget");
            var mail = new Mail(rdoMail, false);

            Assert.Equal("RE: budget", mail.Subject);
            Assert.Equal("body of RE: budget", mail.Body);
            Assert.Equal("reply", mail.EmailType);
            Assert.Equal("<parent@example.test>", mail.ReplyTo);
            Assert.Equal("ts-42", mail.ZenbetraReplyEmailId);
            // OomBackingSource opens the same message as an Outlook item, so the entry ids match.
            Assert.Equal(rdoMail.EntryID, mail.OomBackingSource.EntryID);
        }

        [Fact]
        public void Mail_OverAnOutlookItem_FallsBackToRedemptionForABlankSubject()
        {
            var rdoMail = NewMail("Fwd: minutes");
            object opened = _host.Application.GetNamespace("MAPI").GetItemFromID(rdoMail.EntryID, rdoMail.Store.EntryID);
            var item = (MailItem)opened;
            item.Body = "edited";
            // The Outlook item is edited but not saved: Body is taken from the item, while the
            // whitespace-only subject makes Mail use the saved subject through Redemption instead.
            item.Subject = " ";

            var mail = new Mail(item, false);

            Assert.Equal("edited", mail.Body);
            Assert.Equal("<parent@example.test>", mail.ReplyTo);
            Assert.Equal("Fwd: minutes", mail.Subject);
            Assert.Equal("forward", mail.EmailType);
        }

        [Fact]
        public void Subject_OfAMailWithoutOne_IsNull()
        {
            // An empty subject comes back as null rather than an empty string.
            Assert.Null(new Mail(NewMail(""), false).Subject);
        }

        /// <summary>
        /// The prefix check ignores case, but "Fwd:" without a following space is not taken as a
        /// forward.
        /// </summary>
        [Theory]
        [InlineData("FW: notes", "forward")]
        [InlineData("FWD: notes", "forward")]
        [InlineData("Fwd:notes", "new_email")]
        [InlineData("Review", "new_email")]
        public void EmailType_FollowsTheSubjectPrefix(string subject, string expected)
        {
            Assert.Equal(expected, new Mail(NewMail(subject), false).EmailType);
        }

        [Fact]
        public void OomBackingSource_FailedOffTheMainThread_IsTriedAgainOnTheNextAccess()
        {
            // The second constructor argument is true here, unlike the other tests; reading
            // OomBackingSource on a thread other than the host's main thread is expected to throw
            // InvalidOperationException, whose message ends with that thread's id.
            var mail = new Mail(NewMail("Status"), true);
            Func<Tuple<string, int>> readOnAThread = () =>
            {
                string message = null;
                var thread = new Thread(() =>
                {
                    try { message = mail.OomBackingSource.Subject; }
                    catch (InvalidOperationException ex) { message = ex.Message; }
                });
                thread.Start();
                thread.Join();
                return Tuple.Create(message, thread.ManagedThreadId);
            };

            // The first failure is discarded; the second read must fail afresh with its own thread
            // id, which shows the earlier failure was not cached.
            readOnAThread();
            var second = readOnAThread();
            Assert.EndsWith($"ThreadId: {second.Item2}", second.Item1);
        }
    }
}
