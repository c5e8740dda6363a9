/*
 * Pairs an entry ID with a store entry ID, both fixed by the constructor and exposed read-only.
 */
namespace Zenbetra.MAPI
{
    public class MailIDs
    {
        private string _entryID, _storeEntryID;

        public MailIDs(string entryID, string storeEntryID)
        {
            _entryID = entryID;
            _storeEntryID = storeEntryID;
        }

        public string EntryID
        {
            get { return _entryID; }
        }

        public string StoreEntryID
        {
            get { return _storeEntryID; }
        }
    }
}
