// Stand-in for the rest of Outlook's Application and NameSpace that the add-in calls: the open windows
// (which the stand-in Outlook runner opens, activates and closes), the COM add-ins and language settings,
// Quit, AdvancedSearch, and the session's folders, accounts, user and connection state.
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using Microsoft.Office.Core;
using OutlookHost;
using Redemption;

namespace Microsoft.Office.Interop.Outlook
{
    public partial interface _Application
    {
        NameSpace Session { get; }
        Explorers Explorers { get; }
        Inspectors Inspectors { get; }
        COMAddIns COMAddIns { get; }
        LanguageSettings LanguageSettings { get; }
        string Version { get; }
        Explorer ActiveExplorer();
        Inspector ActiveInspector();
        object ActiveWindow();
        void Quit();
    }

    public partial class Application
    {
        private object _activeWindow;

        /// <summary>Quit was called: the runner closes Outlook.</summary>
        public event Action Quitting;

        /// <summary>An AdvancedSearch finished (on a worker thread); ADXOutlookAppEvents passes it on as AdvancedSearchComplete.</summary>
        public event Action<Search> SearchComplete;

        public NameSpace Session => GetNamespace("MAPI");

        public Explorers Explorers { get; } = new Explorers();

        public Inspectors Inspectors { get; } = new Inspectors();

        public COMAddIns COMAddIns { get; } = new COMAddIns();

        public LanguageSettings LanguageSettings { get; } = new LanguageSettings();

        public string Version { get; set; } = "16.0.0.17928";

        public Explorer ActiveExplorer() => _activeWindow as Explorer ?? Explorers.List.LastOrDefault();

        public Inspector ActiveInspector() => _activeWindow as Inspector;

        public object ActiveWindow() => _activeWindow;

        /// <summary>Opens the window (an Explorer or Inspector) if it is not open, and makes it the active one.</summary>
        public void Activate(object window)
        {
            if (window is Explorer explorer && !Explorers.List.Contains(explorer))
            {
                Explorers.List.Add(explorer);
            }
            if (window is Inspector inspector && !Inspectors.List.Contains(inspector))
            {
                Inspectors.List.Add(inspector);
            }
            _activeWindow = window;
        }

        public void Close(object window)
        {
            Explorers.List.Remove(window as Explorer);
            Inspectors.List.Remove(window as Inspector);
            if (_activeWindow == window)
            {
                _activeWindow = (object)Inspectors.List.LastOrDefault() ?? Explorers.List.LastOrDefault();
            }
        }

        public void Quit() => Quitting?.Invoke();

        /// <summary>
        /// Searches the folder named by Scope ("'\\Store\Folder'", several joined by commas) and, with
        /// SearchSubFolders, its subfolders, for the messages that match Filter (an SQL condition, as
        /// MAPITable.ExecSQL takes it, optionally starting with "@SQL="); SearchComplete follows.
        /// </summary>
        public Search AdvancedSearch(string Scope, object Filter = null, object SearchSubFolders = null, object Tag = null)
        {
            var session = GetNamespace("MAPI");
            var folders = Scope.Split(',').Select(s => session.FolderFromPath(s.Trim().Trim('\'').Trim())).ToList();
            var search = new Search(folders, Filter as string, SearchSubFolders is bool sub && sub, Tag as string);
            Task.Run(() =>
            {
                search.Run();
                SearchComplete?.Invoke(search);
            });
            return search;
        }
    }

    public partial class NameSpace
    {
        public OlExchangeConnectionMode ExchangeConnectionMode => (OlExchangeConnectionMode)(int)_profile.ExchangeConnectionMode;

        public bool Offline => _profile.Offline;

        public Recipient CurrentUser => _profile.CurrentUser == null ? null : new Recipient(_profile.CurrentUser);

        public Accounts Accounts => new Accounts(_profile);

        /// <summary>Sends what waits in the Outbox of every store (nothing goes while offline).</summary>
        public void SendAndReceive(bool showProgressDialog)
        {
            if (_profile.Offline)
            {
                return;
            }
            foreach (var store in _profile.Stores)
            {
                foreach (var message in store.GetDefaultFolder(rdoDefaultFolders.olFolderOutbox).Items.Snapshot())
                {
                    message.Send();
                }
            }
        }

        public bool CompareEntryIDs(string FirstEntryID, string SecondEntryID) => string.Equals(FirstEntryID, SecondEntryID, StringComparison.OrdinalIgnoreCase);

        public MAPIFolder GetDefaultFolder(OlDefaultFolders FolderType) =>
            MAPIFolder.Wrap(_profile.Stores.First().GetDefaultFolder((rdoDefaultFolders)(int)FolderType));

        public MAPIFolder GetFolderFromID(string EntryIDFolder, object EntryIDStore = null)
        {
            return MAPIFolder.Wrap(_profile.Stores.Select(s => s.FindFolder(EntryIDFolder)).FirstOrDefault(f => f != null))
                ?? throw new COMException("The attempted operation failed.  An object could not be found.", unchecked((int)0x8004010F));
        }

        internal RDOFolder FolderFromPath(string path)
        {
            var session = new RDOSession();
            session.MAPIOBJECT = _profile;
            return session.GetFolderFromPath(path);
        }
    }
}
