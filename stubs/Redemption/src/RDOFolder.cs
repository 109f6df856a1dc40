// Stand-in for the Redemption (Outlook MAPI) COM library: folders and folder collections of a PST store.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;

namespace Redemption
{
    /// <summary>
    /// Folders of a PST store and the collections that list them, wrapping folder nodes and their
    /// parent links. Reads and writes take the PstFile.Gate lock, and each change commits the
    /// PstFile. An RDOFolders collection asks its source delegate for its folders on each call,
    /// through a MAPITable it builds on first use and then keeps. That table's order drives
    /// indexing, enumeration and the GetFirst, GetNext, GetPrevious and GetLast cursor.
    /// </summary>
    public class RDOFolder : RDOFolder2
    {
        internal readonly RDOStore StoreObj;
        internal readonly FolderNode Node;

        internal RDOFolder(RDOStore store, FolderNode node)
        {
            StoreObj = store;
            Node = node;
        }

        public RDOStore Store
        {
            get { return StoreObj; }
        }

        public RDOFolder Parent
        {
            get { lock (PstFile.Gate) return Node.Parent == null ? null : new RDOFolder(StoreObj, Node.Parent); }
        }

        public string EntryID
        {
            get { return PstFile.Hex(Node.Pst.EntryId(Node.Id)); }
        }

        public string Name
        {
            get { lock (PstFile.Gate) return Node.Name; }
            set
            {
                lock (PstFile.Gate) {
                    if (Node.Parent != null && Node.Parent.Children.Any(c => c != Node && string.Equals(c.Name, value, StringComparison.OrdinalIgnoreCase))) {
                        throw HR.Error("MAPI_E_COLLISION: a folder named " + value + " exists", HR.MAPI_E_COLLISION);
                    }
                    Redemption.Node.Set(Node.Props, Tag.PR_DISPLAY_NAME, value);
                    Node.Props[Tag.PR_LAST_MODIFICATION_TIME] = Node.Pst.Now(Node.Get(Tag.PR_LAST_MODIFICATION_TIME));
                    Node.Pst.Commit();
                }
            }
        }

        /// <summary>0 mail, 1 appointment, 2 contact, 3 task, 4 journal, 5 note, 6 post.</summary>
        public int DefaultItemType
        {
            get { return Node.ItemType; }
        }

        /// <summary>"\\Store name\Folder\Subfolder"; the IPM root is "\\Store name".</summary>
        public string FolderPath
        {
            get
            {
                lock (PstFile.Gate) {
                    string path = "";
                    for (FolderNode f = Node; f.Parent != null; f = f.Parent) path = "\\" + f.Name + path;
                    return "\\\\" + Node.Pst.Name + path;
                }
            }
        }

        public RDOFolders Folders
        {
            get { return new RDOFolders(StoreObj, Node, () => Node.Children); }
        }

        public RDOItems Items
        {
            get { return new RDOItems(this, false, null); }
        }

        /// <summary>The folder's associated (hidden) messages.</summary>
        public RDOItems HiddenItems
        {
            get { return new RDOItems(this, true, null); }
        }

        /// <summary>The folder itself stands for its MAPI object; MAPIUtils reads its properties.</summary>
        public object MAPIOBJECT
        {
            // In Redemption this property returns the folder's Extended MAPI IMAPIFolder
            // interface; this stub returns the RDOFolder object itself, so code that treats the
            // value as a MAPI interface gets a managed object instead.
            get { return this; }
        }

        /// <summary>A folder property by tag (Integer or MAPITags); null when missing. Setting null removes it.</summary>
        [IndexerName("Fields")]
        public object this[object PropTag]
        {
            get { lock (PstFile.Gate) return Tag.Out(Node.Get(Convert.ToInt32(PropTag))); }
            set
            {
                lock (PstFile.Gate) {
                    Redemption.Node.Set(Node.Props, Convert.ToInt32(PropTag), value);
                    Node.Pst.Commit();
                }
            }
        }

        public int GetIDsFromNames(string GUID, object ID)
        {
            return StoreObj.GetIDsFromNames(GUID, ID);
        }

        /// <summary>Deletes the folder with its messages and subfolders.</summary>
        public void Delete()
        {
            lock (PstFile.Gate) {
                if (Node.Parent == null) throw HR.Error("MAPI_E_NO_SUPPORT: the root folder cannot be deleted", HR.MAPI_E_NO_SUPPORT);
                Node.Parent.Children.Remove(Node);
                Node.Pst.Unregister(Node);
                Node.Pst.Commit();
            }
        }

        /// <summary>Moves the folder under another folder of the same store.</summary>
        public void MoveTo(RDOFolder DestFolder)
        {
            lock (PstFile.Gate) {
                if (DestFolder.Node.Pst != Node.Pst) throw HR.Error("MAPI_E_NO_SUPPORT: folders move within their store", HR.MAPI_E_NO_SUPPORT);
                for (FolderNode f = DestFolder.Node; f != null; f = f.Parent) {
                    if (f == Node) throw HR.Error("MAPI_E_NO_SUPPORT: a folder cannot move into itself", HR.MAPI_E_NO_SUPPORT);
                }
                if (DestFolder.Node.Children.Any(c => string.Equals(c.Name, Node.Name, StringComparison.OrdinalIgnoreCase))) {
                    throw HR.Error("MAPI_E_COLLISION: a folder named " + Node.Name + " exists", HR.MAPI_E_COLLISION);
                }
                Node.Parent.Children.Remove(Node);
                DestFolder.Node.Children.Add(Node);
                Node.Parent = DestFolder.Node;
                Node.Pst.Commit();
            }
        }

        public bool CustomViewsOnly
        {
            get { lock (PstFile.Gate) return (bool)(Node.Get(Tag.CUSTOM_VIEWS_ONLY) ?? false); }
            set { this[Tag.CUSTOM_VIEWS_ONLY] = value; }
        }

        public rdoShowItemCount ShowItemCount
        {
            get { lock (PstFile.Gate) return (rdoShowItemCount)(int)(Node.Get(Tag.SHOW_ITEM_COUNT) ?? 0); }
            set { this[Tag.SHOW_ITEM_COUNT] = (int)value; }
        }

        /// <summary>Public-folder favorites hold no PST folder.</summary>
        public bool IsInPFFavorites
        {
            get { return false; }
        }

        public void AddToPFFavorites()
        {
            throw HR.Error("MAPI_E_NO_SUPPORT: a PST folder is no public folder", HR.MAPI_E_NO_SUPPORT);
        }

        public void RemoveFromPFFavorites()
        {
            throw HR.Error("MAPI_E_NO_SUPPORT: a PST folder is no public folder", HR.MAPI_E_NO_SUPPORT);
        }

        public RDOFolder FindPFFavoritesCopy()
        {
            throw HR.Error("MAPI_E_NO_SUPPORT: a PST folder is no public folder", HR.MAPI_E_NO_SUPPORT);
        }

        /// <summary>Deletes every message and subfolder; the hidden messages too when asked.</summary>
        public void EmptyFolder(object DeleteHiddenMessages = null)
        {
            lock (PstFile.Gate) {
                bool hidden = DeleteHiddenMessages != null && !(DeleteHiddenMessages is System.Reflection.Missing) && Convert.ToBoolean(DeleteHiddenMessages);
                foreach (FolderNode child in Node.Children) Node.Pst.Unregister(child);
                Node.Children.Clear();
                foreach (MessageNode m in Node.Items.Concat(hidden ? Node.Hidden : Enumerable.Empty<MessageNode>())) Node.Pst.Nodes.Remove(m.Id);
                Node.Items.Clear();
                if (hidden) Node.Hidden.Clear();
                Node.Touch();
                Node.Pst.Commit();
            }
        }

        /// <summary>The appointments that overlap the time range, ordered by start.</summary>
        public RDOItems GetActivitiesForTimeRange(DateTime StartTime, DateTime EndTime, bool SortAscending = true)
        {
            const string appointment = "{00062002-0000-0000-C000-000000000046}";
            int start = GetIDsFromNames(appointment, 0x820D) | 0x40;
            int end = GetIDsFromNames(appointment, 0x820E) | 0x40;
            DateTime from = Tag.ToUtc(StartTime);
            DateTime to = Tag.ToUtc(EndTime);
            return new RDOItems(this, false, () => {
                IEnumerable<MessageNode> found = Node.Items.Where(m => m.Get(start) is DateTime && m.Get(end) is DateTime && (DateTime)m.Get(start) < to && (DateTime)m.Get(end) > from);
                return (SortAscending ? found.OrderBy(m => (DateTime)m.Get(start)) : found.OrderByDescending(m => (DateTime)m.Get(start))).ToList();
            });
        }

        /// <summary>The subfolders at every depth.</summary>
        public RDOFolders GetAllChildFolders()
        {
            return new RDOFolders(StoreObj, Node, () => Node.Descendants().ToList());
        }

        /// <summary>Makes this folder the store's default folder of a kind (an rdoDefaultFolders value).</summary>
        public void SetAsDefaultFolder(int FolderType)
        {
            lock (PstFile.Gate) {
                Node.Pst.Defaults[FolderType] = Node.Id;
                Node.Pst.Commit();
            }
        }
    }

    public class RDOFolders : IRDOFolders, IEnumerable
    {
        private readonly RDOStore _store;
        private readonly FolderNode _parent;
        private readonly Func<List<FolderNode>> _source;
        private MAPITable _table;
        private int _cursor;

        internal RDOFolders(RDOStore store, FolderNode parent, Func<List<FolderNode>> source)
        {
            _store = store;
            _parent = parent;
            _source = source;
        }

        /// <summary>The folders in the order of the collection's table, which Sort changes.</summary>
        private List<FolderNode> Rows()
        {
            return MAPITable.Nodes().Cast<FolderNode>().ToList();
        }

        public int Count
        {
            get { lock (PstFile.Gate) return Rows().Count; }
        }

        /// <summary>A folder by 1-based position or by name.</summary>
        public RDOFolder this[object Index]
        {
            get
            {
                lock (PstFile.Gate) {
                    FolderNode node = Index is string
                        ? Rows().FirstOrDefault(f => string.Equals(f.Name, (string)Index, StringComparison.OrdinalIgnoreCase))
                        : Rows().ElementAtOrDefault(Convert.ToInt32(Index) - 1);
                    if (node == null) throw HR.Error("MAPI_E_NOT_FOUND: no folder " + Index, HR.MAPI_E_NOT_FOUND);
                    return new RDOFolder(_store, node);
                }
            }
        }

        /// <summary>
        /// Creates a subfolder. Type is an rdoDefaultFolders value or a container class such as
        /// "IPF.Appointment"; without it the folder takes its parent's item type.
        /// </summary>
        public RDOFolder Add(string Name, object Type = null)
        {
            lock (PstFile.Gate) {
                int itemType = _parent.ItemType;
                if (Type is string) {
                    string[] classes = { "IPF.Note", "IPF.Appointment", "IPF.Contact", "IPF.Task", "IPF.Journal", "IPF.StickyNote", "IPF.Post" };
                    itemType = Math.Max(0, Array.FindIndex(classes, c => ((string)Type).StartsWith(c, StringComparison.OrdinalIgnoreCase)));
                } else if (Type != null && !(Type is System.Reflection.Missing)) {
                    switch ((rdoDefaultFolders)Convert.ToInt32(Type)) {
                        case rdoDefaultFolders.olFolderCalendar: itemType = 1; break;
                        case rdoDefaultFolders.olFolderContacts: itemType = 2; break;
                        case rdoDefaultFolders.olFolderTasks: itemType = 3; break;
                        case rdoDefaultFolders.olFolderJournal: itemType = 4; break;
                        case rdoDefaultFolders.olFolderNotes: itemType = 5; break;
                        default: itemType = 0; break;
                    }
                }
                FolderNode folder = _parent.Pst.NewFolder(_parent, Name, itemType);
                _parent.Pst.Commit();
                return new RDOFolder(_store, folder);
            }
        }

        private RDOFolder At(int cursor)
        {
            lock (PstFile.Gate) {
                List<FolderNode> rows = Rows();
                _cursor = cursor;
                return cursor >= 0 && cursor < rows.Count ? new RDOFolder(_store, rows[cursor]) : null;
            }
        }

        public RDOFolder GetFirst()
        {
            return At(0);
        }

        public RDOFolder GetLast()
        {
            return At(Count - 1);
        }

        public RDOFolder GetNext()
        {
            return At(_cursor + 1);
        }

        public RDOFolder GetPrevious()
        {
            return At(_cursor - 1);
        }

        public void Remove(int Index)
        {
            this[Index].Delete();
        }

        public IEnumerator GetEnumerator()
        {
            lock (PstFile.Gate) return Rows().Select(f => new RDOFolder(_store, f)).ToList().GetEnumerator();
        }

        public IRDOSearchFolder AddSearchFolder(string Name, object Type = null)
        {
            throw HR.Error("MAPI_E_NO_SUPPORT: PST folders hold no search folders", HR.MAPI_E_NO_SUPPORT);
        }

        public object RawTable
        {
            get { return MAPITable; }
        }

        public RDOSession Session
        {
            get { return _store.Session; }
        }

        /// <summary>The hierarchy table; its sort orders the collection.</summary>
        public MAPITable MAPITable
        {
            get
            {
                lock (PstFile.Gate) {
                    if (_table == null) _table = new MAPITable(() => _source().Cast<Node>().ToList(), Tag.PR_DISPLAY_NAME);
                    return _table;
                }
            }
        }
    }
}
