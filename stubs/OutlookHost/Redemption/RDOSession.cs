// Stand-in for Redemption's session (IRDOSession / RDOSession): opens stores, folders and items of an
// in-memory MAPI profile, reached through the MAPIOBJECT of Outlook's namespace or by a logon to the
// profile's name. The shared MAPIOBJECT can be used only on the thread that owns it, as with COM.
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using Microsoft.Office.Interop.Outlook;
using OutlookHost;

namespace Redemption
{
    public partial class RDOSession : IRDOSession
    {
        private const int MAPI_E_NOT_FOUND = unchecked((int)0x8004010F);

        private MapiProfile _profile;

        public string ProfileName => Profile.Name;

        public object MAPIOBJECT
        {
            get => Profile;
            set
            {
                var profile = (MapiProfile)value;
                if (profile.OwnerThreadId != Thread.CurrentThread.ManagedThreadId)
                {
                    throw new COMException("The application called an interface that was marshalled for a different thread.", unchecked((int)0x8001010E));
                }
                _profile = profile;
            }
        }

        /// <summary>
        /// Only ProfileName is read; Password, ShowDialog, NewSession, ParentWindowHandle and
        /// NoMail are ignored, so no profile dialog is ever shown, unlike Redemption with
        /// ShowDialog set to true.
        /// </summary>
        public void Logon(object ProfileName = null, object Password = null, object ShowDialog = null, object NewSession = null, object ParentWindowHandle = null, object NoMail = null)
        {
            _profile = MapiProfile.Find(ProfileName as string)
                ?? throw new COMException("Error in IMAPISession.Logon: MAPI_E_LOGON_FAILED", unchecked((int)0x80040111));
        }

        public void Logoff()
        {
            _profile = null;
        }

        public RDOStore GetStoreFromID(string EntryIDStore, object Flags = null)
        {
            return Profile.Stores.FirstOrDefault(s => s.EntryID == EntryIDStore)
                ?? throw new COMException("Error in IMAPISession.OpenMsgStore: MAPI_E_NOT_FOUND", MAPI_E_NOT_FOUND);
        }

        public RDOFolder GetFolderFromID(string EntryIDFolder, object EntryIDStore = null, object Flags = null)
        {
            return Profile.Stores.Select(s => s.FindFolder(EntryIDFolder)).FirstOrDefault(f => f != null)
                ?? throw new COMException("Error in IMAPISession.OpenEntry: MAPI_E_NOT_FOUND", MAPI_E_NOT_FOUND);
        }

        /// <summary>Path in the form \\StoreName\Folder\Subfolder.</summary>
        public RDOFolder GetFolderFromPath(string FolderPath)
        {
            var parts = FolderPath.TrimStart('\\').Split('\\');
            var store = Profile.Stores.FirstOrDefault(s => string.Equals(s.Name, parts[0], StringComparison.OrdinalIgnoreCase));
            var folder = store?.IPMRootFolder;
            foreach (var name in parts.Skip(1))
            {
                folder = folder?.Folders.List.FirstOrDefault(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase));
            }
            return folder ?? throw new COMException("Could not open folder " + FolderPath, MAPI_E_NOT_FOUND);
        }

        public RDOAccounts Accounts => new RDOAccounts(Profile);

        /// <summary>
        /// Only mail and meeting items are converted, to the message they wrap; Redemption also
        /// converts folders, stores and other item kinds, which this stub rejects with
        /// ArgumentException.
        /// </summary>
        public dynamic GetRDOObjectFromOutlookObject(object OutlookObject)
        {
            switch (OutlookObject)
            {
                case MailItem mail:
                    return mail.Message;
                case MeetingItem meeting:
                    return meeting.Message;
                default:
                    throw new ArgumentException("Unsupported Outlook object", nameof(OutlookObject));
            }
        }

        private MapiProfile Profile => _profile
            ?? throw new COMException("The session is not logged on: MAPI_E_NOT_INITIALIZED", unchecked((int)0x80040605));
    }
}
