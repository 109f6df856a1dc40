// Stand-in for the Redemption (Outlook MAPI) COM library: a folder's messages and one message.
// A message opened from a store works on its own copy of the properties until Save writes them back.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;

namespace Redemption
{
    public class RDOItems : IEnumerable
    {
        private static readonly string[] Classes = { "IPM.Note", "IPM.Appointment", "IPM.Contact", "IPM.Task", "IPM.Activity", "IPM.StickyNote", "IPM.Post" };

        private readonly RDOFolder _folder;
        private readonly bool _hidden;
        private readonly Func<List<MessageNode>> _source;
        private MAPITable _table;

        internal RDOItems(RDOFolder folder, bool hidden, Func<List<MessageNode>> source)
        {
            _folder = folder;
            _hidden = hidden;
            _source = source;
        }

        private List<MessageNode> List()
        {
            return _source != null ? _source() : _folder.Node.Contents(_hidden);
        }

        public int Count
        {
            get { lock (PstFile.Gate) return List().Count; }
        }

        /// <summary>A new, unsaved message; Type is a message class or an item type 0 to 6, else the folder's.</summary>
        public RDOMail Add(object Type = null)
        {
            lock (PstFile.Gate) {
                string messageClass = Type as string;
                if (messageClass == null) {
                    messageClass = Classes[Type == null || Type is System.Reflection.Missing ? _folder.Node.ItemType : Convert.ToInt32(Type)];
                }
                return RDOMail.New(_folder.StoreObj, _folder.Node, _hidden, messageClass);
            }
        }

        /// <summary>Copies the messages of this folder that the entry IDs name into another folder.</summary>
        public void CopyMultiple(object EntryIDs, RDOFolder DestFolder)
        {
            lock (PstFile.Gate) {
                PstFile pst = _folder.Node.Pst;
                foreach (object id in (IEnumerable)EntryIDs) {
                    MessageNode node = pst.Find<MessageNode>(Convert.ToString(id));
                    if (node.Parent != _folder.Node) throw HR.Error("MAPI_E_NOT_FOUND: the message is in another folder", HR.MAPI_E_NOT_FOUND);
                    RDOMail.CopyNode(node.Props, pst, DestFolder.Node, node.Associated);
                }
                DestFolder.Node.Pst.Commit();
            }
        }

        public IEnumerator GetEnumerator()
        {
            lock (PstFile.Gate) return List().Select(m => RDOMail.Open(_folder.StoreObj, m)).ToList().GetEnumerator();
        }

        /// <summary>The contents table of these messages.</summary>
        public MAPITable MAPITable
        {
            get
            {
                lock (PstFile.Gate) {
                    if (_table == null) _table = new MAPITable(() => List().Cast<Node>().ToList(), Tag.PR_SUBJECT);
                    return _table;
                }
            }
        }
    }

    public class RDOMail
    {
        private static readonly DateTime NoDate = new DateTime(4501, 1, 1);

        internal RDOStore StoreObj;
        internal MessageNode Node;
        internal Dictionary<int, object> Props;

        internal static RDOMail Open(RDOStore store, MessageNode node)
        {
            RDOMail mail = ((string)node.Get(Tag.PR_MESSAGE_CLASS) ?? "").StartsWith("IPM.Task", StringComparison.OrdinalIgnoreCase) ? new RDOTaskItem() : new RDOMail();
            mail.StoreObj = store;
            mail.Node = node;
            mail.Props = new Dictionary<int, object>(node.Props);
            return mail;
        }

        internal static RDOMail New(RDOStore store, FolderNode folder, bool associated, string messageClass)
        {
            MessageNode node = new MessageNode { Pst = folder.Pst, Parent = folder, Associated = associated };
            Redemption.Node.Set(node.Props, Tag.PR_MESSAGE_CLASS, messageClass);
            Redemption.Node.Set(node.Props, Tag.PR_MESSAGE_FLAGS, Tag.MSGFLAG_READ | Tag.MSGFLAG_UNSENT);
            return Open(store, node);
        }

        /// <summary>Adds a message with the given properties to a folder; the caller commits.</summary>
        internal static MessageNode CopyNode(Dictionary<int, object> props, PstFile source, FolderNode dest, bool associated)
        {
            MessageNode node = new MessageNode { Parent = dest, Associated = associated, Props = dest.Pst.Translate(props, source) };
            if (!node.Props.ContainsKey(Tag.PR_LAST_MODIFICATION_TIME)) node.Props[Tag.PR_LAST_MODIFICATION_TIME] = dest.Pst.Now(null);
            if (!node.Props.ContainsKey(Tag.PR_CREATION_TIME)) node.Props[Tag.PR_CREATION_TIME] = node.Props[Tag.PR_LAST_MODIFICATION_TIME];
            dest.Pst.Register(node);
            dest.Contents(associated).Add(node);
            dest.Touch();
            return node;
        }

        internal object Get(int tag)
        {
            lock (PstFile.Gate) return Node.Get(Props, tag);
        }

        internal void Set(int tag, object value)
        {
            lock (PstFile.Gate) Redemption.Node.Set(Props, tag, value);
        }

        private int Flags
        {
            get { return (int)(Get(Tag.PR_MESSAGE_FLAGS) ?? 0); }
            set { Set(Tag.PR_MESSAGE_FLAGS, value); }
        }

        /// <summary>Empty until a new message is saved.</summary>
        public string EntryID
        {
            get { return Node.Id == 0 ? "" : PstFile.Hex(Node.Pst.EntryId(Node.Id)); }
        }

        public RDOFolder Parent
        {
            get { return new RDOFolder(StoreObj, Node.Parent); }
        }

        public string MessageClass
        {
            get { return (string)Get(Tag.PR_MESSAGE_CLASS) ?? ""; }
            set { Set(Tag.PR_MESSAGE_CLASS, value); }
        }

        public string Subject
        {
            get { return (string)Get(Tag.PR_SUBJECT) ?? ""; }
            set { Set(Tag.PR_SUBJECT, value); }
        }

        public bool UnRead
        {
            get { return (Flags & Tag.MSGFLAG_READ) == 0; }
            set { Flags = value ? Flags & ~Tag.MSGFLAG_READ : Flags | Tag.MSGFLAG_READ; }
        }

        public bool Sent
        {
            get { return (Flags & Tag.MSGFLAG_UNSENT) == 0; }
            set { Flags = value ? Flags & ~Tag.MSGFLAG_UNSENT : Flags | Tag.MSGFLAG_UNSENT; }
        }

        /// <summary>Local time; 1/1/4501 when the message has none.</summary>
        public DateTime SentOn
        {
            get { return (DateTime?)Tag.Out(Get(Tag.PR_CLIENT_SUBMIT_TIME)) ?? NoDate; }
            set { Set(Tag.PR_CLIENT_SUBMIT_TIME, value); }
        }

        /// <summary>Local time of the last Save; 1/1/4501 for a message never saved.</summary>
        public DateTime LastModificationTime
        {
            get { return (DateTime?)Tag.Out(Get(Tag.PR_LAST_MODIFICATION_TIME)) ?? NoDate; }
        }

        public int Sensitivity
        {
            get { return (int)(Get(Tag.PR_SENSITIVITY) ?? 0); }
            set { Set(Tag.PR_SENSITIVITY, value); }
        }

        /// <summary>A property by tag (Integer or MAPITags); null when missing. Setting null removes it.</summary>
        [IndexerName("Fields")]
        public object this[object PropTag]
        {
            get { return Tag.Out(Get(Convert.ToInt32(PropTag))); }
            set { Set(Convert.ToInt32(PropTag), value); }
        }

        /// <summary>
        /// Onto a message: copies every property onto it, which its Save keeps. Into a folder: makes a
        /// saved copy there and returns it.
        /// </summary>
        public object CopyTo(object DestFolderOrItem)
        {
            lock (PstFile.Gate) {
                RDOMail item = DestFolderOrItem as RDOMail;
                if (item != null) {
                    foreach (KeyValuePair<int, object> p in item.Node.Pst.Translate(Props, Node.Pst)) Redemption.Node.Set(item.Props, p.Key, p.Value);
                    return item;
                }
                RDOFolder folder = (RDOFolder)DestFolderOrItem;
                MessageNode copy = CopyNode(Props, Node.Pst, folder.Node, Node.Associated);
                folder.Node.Pst.Commit();
                return Open(folder.StoreObj, copy);
            }
        }

        /// <summary>Moves the message into another folder, of this store or of another.</summary>
        public RDOMail Move(RDOFolder DestFolder)
        {
            lock (PstFile.Gate) {
                if (DestFolder.Node.Pst != Node.Pst) {
                    RDOMail copy = (RDOMail)CopyTo(DestFolder);
                    Delete();
                    return copy;
                }
                Node.Parent.Contents(Node.Associated).Remove(Node);
                Node.Parent.Touch();
                Node.Parent = DestFolder.Node;
                DestFolder.Node.Contents(Node.Associated).Add(Node);
                DestFolder.Node.Touch();
                Node.Pst.Commit();
                return this;
            }
        }

        /// <summary>Writes the properties to the store; a new message gets its entry ID here.</summary>
        public void Save()
        {
            lock (PstFile.Gate) {
                Props[Tag.PR_LAST_MODIFICATION_TIME] = Node.Pst.Now(Node.Get(Tag.PR_LAST_MODIFICATION_TIME));
                if (!Props.ContainsKey(Tag.PR_CREATION_TIME)) Props[Tag.PR_CREATION_TIME] = Props[Tag.PR_LAST_MODIFICATION_TIME];
                if (Node.Id == 0) {
                    Node.Pst.Register(Node);
                    Node.Parent.Contents(Node.Associated).Add(Node);
                }
                Node.Props = new Dictionary<int, object>(Props);
                Node.Parent.Touch();
                Node.Pst.Commit();
            }
        }

        /// <summary>Deletes the message; DeleteFlags 1 moves it to Deleted Items instead.</summary>
        public void Delete(object DeleteFlags = null)
        {
            lock (PstFile.Gate) {
                if (Node.Id == 0) return;
                int deleted;
                if (DeleteFlags != null && !(DeleteFlags is System.Reflection.Missing) && Convert.ToInt32(DeleteFlags) == 1
                    && Node.Pst.Defaults.TryGetValue((int)rdoDefaultFolders.olFolderDeletedItems, out deleted) && deleted != Node.Parent.Id && Node.Pst.Nodes.ContainsKey(deleted)) {
                    Move(new RDOFolder(StoreObj, (FolderNode)Node.Pst.Nodes[deleted]));
                    return;
                }
                Node.Parent.Contents(Node.Associated).Remove(Node);
                Node.Pst.Nodes.Remove(Node.Id);
                Node.Parent.Touch();
                Node.Pst.Commit();
            }
        }
    }

    /// <summary>A task, as the store opens messages of class IPM.Task.</summary>
    public class RDOTaskItem : RDOMail
    {
        /// <summary>The task status (0 not started to 4 deferred), a named property of the task set.</summary>
        public int Status
        {
            get { return (int)(Get(StoreObj.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", 0x8101) | 3) ?? 0); }
        }
    }
}
