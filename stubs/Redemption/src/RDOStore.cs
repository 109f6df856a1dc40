// Stand-in for the Redemption (Outlook MAPI) COM library: a store, here always a PST file.
using System;

namespace Redemption
{
    public class RDOStore : IRDOStore
    {
        internal readonly PstFile Pst;
        private readonly RDOSession _session;

        internal RDOStore(RDOSession session, PstFile pst)
        {
            _session = session;
            Pst = pst;
        }

        public RDOSession Session
        {
            get { return _session; }
        }

        public string Name
        {
            get { lock (PstFile.Gate) return Pst.Name; }
            set
            {
                lock (PstFile.Gate) {
                    Pst.Name = value;
                    Pst.Commit();
                }
            }
        }

        public string EntryID
        {
            get { return PstFile.Hex(Pst.EntryId(0)); }
        }

        public TxStoreKind StoreKind
        {
            get { return TxStoreKind.skPstUnicode; }
        }

        public RDOFolder IPMRootFolder
        {
            get { lock (PstFile.Gate) return new RDOFolder(this, Pst.Root); }
        }

        /// <summary>The folder an entry ID names; fails when the store has none.</summary>
        public RDOFolder GetFolderFromID(string EntryIDFolder, object Flags = null)
        {
            lock (PstFile.Gate) return new RDOFolder(this, Pst.Find<FolderNode>(EntryIDFolder));
        }

        /// <summary>The message an entry ID names; fails when the store has none.</summary>
        public RDOMail GetMessageFromID(string EntryIDMessage, object Flags = null)
        {
            lock (PstFile.Gate) return RDOMail.Open(this, Pst.Find<MessageNode>(EntryIDMessage));
        }

        /// <summary>The store's default folder of a kind; fails when the store has none.</summary>
        public RDOFolder GetDefaultFolder(rdoDefaultFolders FolderType)
        {
            lock (PstFile.Gate) {
                int id;
                Node node;
                if (!Pst.Defaults.TryGetValue((int)FolderType, out id) || !Pst.Nodes.TryGetValue(id, out node)) {
                    throw HR.Error("MAPI_E_NOT_FOUND: the store has no " + FolderType, HR.MAPI_E_NOT_FOUND);
                }
                return new RDOFolder(this, (FolderNode)node);
            }
        }

        /// <summary>The tag (type bits 0) of a named property: a property set GUID and a numeric id or a name.</summary>
        public int GetIDsFromNames(string GUID, object ID)
        {
            lock (PstFile.Gate) return Pst.NamedId(GUID, ID) << 16;
        }
    }

    public class RDOPstStore : RDOStore
    {
        internal RDOPstStore(RDOSession session, PstFile pst) : base(session, pst)
        {
        }

        public string PstPath
        {
            get { return Pst.Path; }
        }
    }
}
