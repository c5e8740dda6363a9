/*
 * Collection fixture that builds one Outlook over a fresh profile and initializes the static
 * MAPIManager once for all MAPI tests. The profile has an address-book account and a
 * mail-and-store account. Tests get isolated stores from NewStore and seed them with AddMail,
 * which records each mail's entry id under a readable key so assertions can compare keys instead
 * of ids.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using AddinExpress.MSO;
using Microsoft.Office.Interop.Outlook;
using OutlookHost;
using Redemption;
using Xunit;
using Zenbetra.MAPI;

namespace Zenbetra.Tests.MAPI
{
    /// <summary>
    /// One Outlook over one profile, started once as the add-in does: MAPIManager.Initialize with the
    /// namespace's MAPIOBJECT on the thread that owns it. MAPIManager is static, so every test that uses it
    /// is in this one collection.
    /// </summary>
    public class MapiHostFixture
    {
        /// <summary>
        /// The order matters: the accounts must exist before Application opens the profile, and
        /// MAPIManager.Initialize gets the namespace's MAPIOBJECT together with the constructing
        /// thread's id, which it treats as the main thread.
        /// </summary>
        public MapiHostFixture()
        {
            Profile = new MapiProfile("Outlook-" + Guid.NewGuid().ToString("N"));
            Profile.Accounts.Add(new RDOAccount("Directory", (int)rdoAccountCategory.acAddressBook));
            Profile.Accounts.Add(new RDOAccount("alice@example.test", (int)(rdoAccountCategory.acMail | rdoAccountCategory.acStore)));
            Application = new Application(Profile);
            // Sets the Outlook application as the host of an add-in module; the object is not kept
            // here.
            new ADXAddinModule { HostApplication = Application };
            MAPIManager.Initialize(Application.GetNamespace("MAPI").MAPIOBJECT, NLog.LogManager.CreateNullLogger(), Thread.CurrentThread.ManagedThreadId);
        }

        public MapiProfile Profile { get; }

        public Application Application { get; }

        public RDOStore NewStore()
        {
            // The name uses the store count taken before the Add, so the stores come out as
            // "Mailbox 0", "Mailbox 1" and so on, each name distinct.
            var store = new RDOStore("Mailbox " + Profile.Stores.Count);
            Profile.Stores.Add(store);
            return store;
        }

        /// <summary>
        /// The message class defaults to an ordinary mail, and a sync count is written as an
        /// integer user property only when one is given.
        /// </summary>
        public static RDOMail AddMail(RDOFolder folder, Dictionary<string, string> ids, string key, DateTime sent, DateTime received, int? syncCount = null, string messageClass = "IPM.Note")
        {
            var mail = folder.Items.Add(messageClass);
            mail.Subject = key;
            mail.SentOn = sent;
            mail.ReceivedTime = received;
            if (syncCount.HasValue)
            {
                mail.UserProperties.Add("ZenbetraSyncCount", rdoUserPropertyType.olInteger).Value = syncCount.Value;
            }
            mail.Save();
            // The entry id is read after Save, and an id that is already present is overwritten
            // with the new key.
            ids[mail.EntryID] = key;
            return mail;
        }
    }

    /// <summary>
    /// Ties the "MAPIManager" collection name to a single MapiHostFixture instance shared by every
    /// class marked with it.
    /// </summary>
    [CollectionDefinition("MAPIManager")]
    public class MapiManagerCollection : ICollectionFixture<MapiHostFixture>
    {
    }
}
