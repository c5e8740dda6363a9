/*
 * Holds a machine GUID plus two folder and store ID pairs, one for compliance and one for offline
 * send, that other code sets and reads through properties. Each setter takes a lock on one private
 * object, while each getter returns its field without locking.
 */
using System;

namespace Zenbetra.MAPI
{
    public class AppContext
    {
        /// <summary>
        /// Created once in the constructor and shared by all five setters, so a write to any
        /// property waits for a write to any other.
        /// </summary>
        private object _syncObject;
        /// <summary>
        /// Folder and store IDs are separate properties with separate locks, so nothing keeps a
        /// pair together; a reader can see a new folder ID with the old store ID between two sets.
        /// </summary>
        private string _offlineSend_folder_ID;
        private string _offlineSend_store_ID;

        private string _compliance_folder_ID;
        private string _compliance_store_ID;

        private string _machine_guid;

        public AppContext()
        {
            _syncObject = new object();
        }

        public string MachineGUID
        {
            get { return _machine_guid; }
            set
            {
                lock (_syncObject)
                {
                    _machine_guid = value;
                }
            }
        }

        public string ComplianceFolderID
        {
            get { return _compliance_folder_ID; }
            set
            {
                lock (_syncObject)
                {
                    _compliance_folder_ID = value;
                }
            }
        }

        public string ComplianceStoreID
        {
            get { return _compliance_store_ID; }
            set
            {
                lock (_syncObject)
                {
                    _compliance_store_ID = value;
                }
            }
        }

        public string OfflineSendFolderID
        {
            get { return _offlineSend_folder_ID; }
            set
            {
                lock (_syncObject)
                {
                    _offlineSend_folder_ID = value;
                }
            }
        }

        public string OfflineSendStoreID
        {
            get { return _offlineSend_store_ID; }
            set
            {
                lock (_syncObject)
                {
                    _offlineSend_store_ID = value;
                }
            }
        }
    }
}
