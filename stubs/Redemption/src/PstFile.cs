// Stand-in for the Redemption (Outlook MAPI) COM library: the store data behind the RDO objects.
// A PST here is this stand-in's own XML file: a folder tree whose folders and messages are property bags
// keyed by property tag, with the store's named-property map and its default folders. Every change is
// written to the file at once; one lock guards all stores, so a reader thread and the main thread can
// use the same store.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml.Linq;

namespace Redemption
{
    internal static class HR
    {
        public const int MAPI_E_NO_SUPPORT = unchecked((int)0x80040102);
        public const int MAPI_E_INVALID_ENTRYID = unchecked((int)0x80040107);
        public const int MAPI_E_NOT_ENOUGH_DISK = unchecked((int)0x8004010D);
        public const int MAPI_E_NOT_FOUND = unchecked((int)0x8004010F);
        public const int MAPI_E_INVALID_TYPE = unchecked((int)0x80040302);
        public const int MAPI_E_COLLISION = unchecked((int)0x80040604);

        public static COMException Error(string text, int hr)
        {
            return new COMException(text, hr);
        }
    }

    internal static class Tag
    {
        public const int PR_MESSAGE_CLASS = 0x001A001F;
        public const int PR_SUBJECT = 0x0037001F;
        public const int PR_SENSITIVITY = 0x00360003;
        public const int PR_CLIENT_SUBMIT_TIME = 0x00390040;
        public const int PR_MESSAGE_FLAGS = 0x0E070003;
        public const int PR_PARENT_ENTRYID = 0x0E090102;
        public const int PR_NORMALIZED_SUBJECT = 0x0E1D001F;
        public const int PR_OBJECT_TYPE = 0x0FFE0003;
        public const int PR_STORE_ENTRYID = 0x0FFB0102;
        public const int PR_ENTRYID = 0x0FFF0102;
        public const int PR_ATTR_HIDDEN = 0x10F4000B;
        public const int PR_DISPLAY_NAME = 0x3001001F;
        public const int PR_CREATION_TIME = 0x30070040;
        public const int PR_LAST_MODIFICATION_TIME = 0x30080040;
        public const int PR_CONTENT_COUNT = 0x36020003;
        public const int PR_CONTENT_UNREAD = 0x36030003;
        public const int PR_SUBFOLDERS = 0x360A000B;
        public const int PR_ASSOC_CONTENT_COUNT = 0x36170003;
        public const int PR_FOLDER_CHILD_COUNT = 0x66380003;
        public const int PR_LONGTERM_ENTRYID_FROM_TABLE = 0x66700102;
        public const int PR_LOCAL_COMMIT_TIME_MAX = 0x670A0040;
        // Folder view settings of this stand-in, kept in the folder's own range of tags.
        public const int CUSTOM_VIEWS_ONLY = 0x7C01000B;
        public const int SHOW_ITEM_COUNT = 0x7C020003;

        public const int MSGFLAG_READ = 1;
        public const int MSGFLAG_UNSENT = 8;

        /// <summary>String8 and Unicode tags of one property are one property.</summary>
        public static int Key(int tag)
        {
            int type = tag & 0xFFFF;
            if (type == 0x001E) return (tag & unchecked((int)0xFFFF0000)) | 0x001F;
            if (type == 0x101E) return (tag & unchecked((int)0xFFFF0000)) | 0x101F;
            return tag;
        }

        /// <summary>The value converted to the tag's type; dates are kept in UTC, others taken as local.</summary>
        public static object Coerce(int tag, object value)
        {
            switch (tag & 0xFFFF) {
                case 0x0002: return Convert.ToInt16(value);
                case 0x0003: return Convert.ToInt32(value);
                case 0x0005: return Convert.ToDouble(value);
                case 0x000B: return Convert.ToBoolean(value);
                case 0x0014: return Convert.ToInt64(value);
                case 0x001E:
                case 0x001F: return Convert.ToString(value);
                case 0x0040: return ToUtc(Convert.ToDateTime(value));
                case 0x0102: return ((byte[])value).Clone();
                case 0x1003: return ((IEnumerable)value).Cast<object>().Select(v => Convert.ToInt32(v)).ToArray();
                case 0x101E:
                case 0x101F: return ((IEnumerable)value).Cast<object>().Select(v => Convert.ToString(v)).ToArray();
            }
            throw HR.Error("MAPI_E_INVALID_TYPE", HR.MAPI_E_INVALID_TYPE);
        }

        /// <summary>A value as RDO objects hand it out: dates in local time, arrays as copies.</summary>
        public static object Out(object value)
        {
            if (value is DateTime) return ((DateTime)value).ToLocalTime();
            if (value is Array) return ((Array)value).Clone();
            return value;
        }

        /// <summary>
        /// Order of two values as tables sort and restrict: missing first, strings as String.CompareTo
        /// orders them, binaries byte by byte.
        /// </summary>
        public static int Compare(object a, object b)
        {
            if (a == null || b == null) return a == null ? (b == null ? 0 : -1) : 1;
            if (a.GetType() != b.GetType()) return string.CompareOrdinal(a.GetType().Name, b.GetType().Name);
            if (a is string) return string.Compare((string)a, (string)b, StringComparison.CurrentCulture);
            if (a is byte[]) {
                byte[] x = (byte[])a, y = (byte[])b;
                for (int i = 0; i < Math.Min(x.Length, y.Length); i++) {
                    if (x[i] != y[i]) return x[i].CompareTo(y[i]);
                }
                return x.Length.CompareTo(y.Length);
            }
            if (a is IComparable) return ((IComparable)a).CompareTo(b);
            return 0;
        }

        public static DateTime ToUtc(DateTime value)
        {
            return value.Kind == DateTimeKind.Utc ? value : DateTime.SpecifyKind(value, DateTimeKind.Local).ToUniversalTime();
        }

        public static string Write(int tag, object value)
        {
            switch (tag & 0xFFFF) {
                case 0x0005: return ((double)value).ToString("R", CultureInfo.InvariantCulture);
                case 0x000B: return (bool)value ? "1" : "0";
                case 0x0040: return ((DateTime)value).Ticks.ToString(CultureInfo.InvariantCulture);
                case 0x0102: return Convert.ToBase64String((byte[])value);
            }
            return Convert.ToString(value, CultureInfo.InvariantCulture);
        }

        public static object Read(int tag, string text)
        {
            switch (tag & 0xFFFF) {
                case 0x0002: return short.Parse(text, CultureInfo.InvariantCulture);
                case 0x0003: return int.Parse(text, CultureInfo.InvariantCulture);
                case 0x0005: return double.Parse(text, CultureInfo.InvariantCulture);
                case 0x000B: return text == "1";
                case 0x0014: return long.Parse(text, CultureInfo.InvariantCulture);
                case 0x0040: return new DateTime(long.Parse(text, CultureInfo.InvariantCulture), DateTimeKind.Utc);
                case 0x0102: return Convert.FromBase64String(text);
            }
            return text;
        }
    }

    /// <summary>A folder or a message: a property bag in a store.</summary>
    internal abstract class Node
    {
        public int Id;
        public PstFile Pst;
        public FolderNode Parent;
        public Dictionary<int, object> Props = new Dictionary<int, object>();

        /// <summary>Properties that MAPI works out rather than stores.</summary>
        protected virtual object Computed(Dictionary<int, object> props, int key)
        {
            switch (key) {
                case Tag.PR_ENTRYID:
                case Tag.PR_LONGTERM_ENTRYID_FROM_TABLE:
                    return Id == 0 ? null : Pst.EntryId(Id);
                case Tag.PR_PARENT_ENTRYID:
                    return Parent == null ? null : Pst.EntryId(Parent.Id);
                case Tag.PR_STORE_ENTRYID:
                    return Pst.EntryId(0);
            }
            return null;
        }

        /// <summary>The value of a tag, or null when the node lacks it.</summary>
        public object Get(int tag)
        {
            return Get(Props, tag);
        }

        public object Get(Dictionary<int, object> props, int tag)
        {
            int key = Tag.Key(tag);
            object value = Computed(props, key);
            if (value != null) return value;
            if ((tag & 0xFFFF) == 0) {
                int id = tag >> 16;
                foreach (KeyValuePair<int, object> p in props) {
                    if (p.Key >> 16 == id) return p.Value;
                }
                return null;
            }
            props.TryGetValue(key, out value);
            return value;
        }

        public static void Set(Dictionary<int, object> props, int tag, object value)
        {
            int id = tag >> 16;
            foreach (int key in props.Keys.Where(k => k >> 16 == id).ToList()) {
                props.Remove(key);
            }
            if (value != null) props[Tag.Key(tag)] = Tag.Coerce(tag, value);
        }
    }

    internal sealed class MessageNode : Node
    {
        public bool Associated;

        protected override object Computed(Dictionary<int, object> props, int key)
        {
            switch (key) {
                case Tag.PR_OBJECT_TYPE:
                    return 5;
                case Tag.PR_NORMALIZED_SUBJECT:
                    // The subject without a prefix such as "RE: ".
                    object subject;
                    if (!props.TryGetValue(Tag.PR_SUBJECT, out subject)) return null;
                    string text = (string)subject;
                    int colon = text.IndexOf(": ", StringComparison.Ordinal);
                    if (colon >= 1 && colon <= 3 && text.Substring(0, colon).All(char.IsLetter)) text = text.Substring(colon + 2);
                    return text;
            }
            return base.Computed(props, key);
        }
    }

    internal sealed class FolderNode : Node
    {
        public int ItemType;
        public List<FolderNode> Children = new List<FolderNode>();
        public List<MessageNode> Items = new List<MessageNode>();
        public List<MessageNode> Hidden = new List<MessageNode>();

        public string Name
        {
            get { return (string)Get(Tag.PR_DISPLAY_NAME) ?? ""; }
        }

        protected override object Computed(Dictionary<int, object> props, int key)
        {
            switch (key) {
                case Tag.PR_OBJECT_TYPE: return 3;
                case Tag.PR_CONTENT_COUNT: return Items.Count;
                case Tag.PR_CONTENT_UNREAD: return Items.Count(m => ((int)(m.Get(Tag.PR_MESSAGE_FLAGS) ?? 0) & Tag.MSGFLAG_READ) == 0);
                case Tag.PR_ASSOC_CONTENT_COUNT: return Hidden.Count;
                case Tag.PR_SUBFOLDERS: return Children.Count > 0;
                case Tag.PR_FOLDER_CHILD_COUNT: return Children.Count;
            }
            return base.Computed(props, key);
        }

        public List<MessageNode> Contents(bool hidden)
        {
            return hidden ? Hidden : Items;
        }

        /// <summary>Marks a change of the folder's contents.</summary>
        public void Touch()
        {
            Props[Tag.PR_LOCAL_COMMIT_TIME_MAX] = Pst.Now(Get(Tag.PR_LOCAL_COMMIT_TIME_MAX));
        }

        public IEnumerable<FolderNode> Descendants()
        {
            foreach (FolderNode child in Children) {
                yield return child;
                foreach (FolderNode grandChild in child.Descendants()) yield return grandChild;
            }
        }
    }

    internal sealed class PstFile
    {
        /// <summary>Guards every store; taken by each RDO member that reads or changes one.</summary>
        public static readonly object Gate = new object();

        private static readonly Dictionary<string, PstFile> Open = new Dictionary<string, PstFile>();

        public string Path;
        public Guid Uid;
        public string Name;
        public FolderNode Root;
        public Dictionary<int, Node> Nodes = new Dictionary<int, Node>();
        public Dictionary<int, int> Defaults = new Dictionary<int, int>();
        private Dictionary<string, int> _names = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
        private int _nextId = 1;
        private DateTime _stampTime;
        private long _stampLength;

        /// <summary>
        /// The store of a PST file. One PstFile is shared by every session that opens the file, and read
        /// anew when the file was changed by another process. A missing file is created when create is set.
        /// </summary>
        public static PstFile Get(string path, bool create, string displayName)
        {
            lock (Gate) {
                string full = System.IO.Path.GetFullPath(path);
                PstFile pst;
                FileInfo info = new FileInfo(full);
                if (Open.TryGetValue(full, out pst) && info.Exists && info.LastWriteTimeUtc == pst._stampTime && info.Length == pst._stampLength) {
                    return pst;
                }
                if (info.Exists) {
                    pst = Load(full);
                } else if (create) {
                    pst = new PstFile { Path = full, Uid = Guid.NewGuid() };
                    pst.Name = string.IsNullOrEmpty(displayName) ? System.IO.Path.GetFileNameWithoutExtension(full) : displayName;
                    pst.Root = (FolderNode)pst.Register(new FolderNode { ItemType = 0 });
                    Node.Set(pst.Root.Props, Tag.PR_DISPLAY_NAME, "Top of Personal Folders");
                    FolderNode deleted = pst.NewFolder(pst.Root, "Deleted Items", 0);
                    pst.Defaults[(int)rdoDefaultFolders.olFolderDeletedItems] = deleted.Id;
                    pst.Commit();
                } else {
                    throw HR.Error("MAPI_E_NOT_FOUND: " + full, HR.MAPI_E_NOT_FOUND);
                }
                Open[full] = pst;
                return pst;
            }
        }

        public DateTime Now(object previous)
        {
            DateTime now = DateTime.UtcNow;
            if (previous is DateTime && (DateTime)previous >= now) now = ((DateTime)previous).AddTicks(1);
            return now;
        }

        public Node Register(Node node)
        {
            node.Pst = this;
            if (node.Id == 0) node.Id = _nextId++;
            Nodes[node.Id] = node;
            return node;
        }

        public void Unregister(FolderNode folder)
        {
            Nodes.Remove(folder.Id);
            foreach (MessageNode m in folder.Items.Concat(folder.Hidden)) Nodes.Remove(m.Id);
            foreach (FolderNode child in folder.Children) Unregister(child);
        }

        public FolderNode NewFolder(FolderNode parent, string name, int itemType)
        {
            if (parent.Children.Any(c => string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))) {
                throw HR.Error("MAPI_E_COLLISION: a folder named " + name + " exists", HR.MAPI_E_COLLISION);
            }
            FolderNode folder = (FolderNode)Register(new FolderNode { ItemType = itemType, Parent = parent });
            Node.Set(folder.Props, Tag.PR_DISPLAY_NAME, name);
            folder.Props[Tag.PR_CREATION_TIME] = folder.Props[Tag.PR_LAST_MODIFICATION_TIME] = Now(null);
            parent.Children.Add(folder);
            return folder;
        }

        /// <summary>A copy of a message's properties under this store's named-property ids.</summary>
        public Dictionary<int, object> Translate(Dictionary<int, object> props, PstFile source)
        {
            Dictionary<int, object> copy = new Dictionary<int, object>();
            foreach (KeyValuePair<int, object> p in props) {
                int tag = p.Key;
                if (source != this && (tag >> 16 & 0xFFFF) >= 0x8000) {
                    string name = source._names.FirstOrDefault(n => n.Value == (tag >> 16 & 0xFFFF)).Key;
                    if (name == null) continue;
                    tag = NamedId(name) << 16 | (tag & 0xFFFF);
                }
                copy[tag] = p.Value is Array ? ((Array)p.Value).Clone() : p.Value;
            }
            return copy;
        }

        /// <summary>The id of a named property, allocated on first use. A new name is written with the next change.</summary>
        public int NamedId(string guid, object id)
        {
            string key = new Guid(guid).ToString("B").ToUpperInvariant() + (id is string ? "|S:" + id : "|L:" + Convert.ToInt32(id).ToString(CultureInfo.InvariantCulture));
            return NamedId(key);
        }

        private int NamedId(string key)
        {
            int propId;
            if (!_names.TryGetValue(key, out propId)) {
                propId = 0x8000 + _names.Count;
                _names.Add(key, propId);
            }
            return propId;
        }

        public byte[] EntryId(int id)
        {
            byte[] bytes = new byte[24];
            Uid.ToByteArray().CopyTo(bytes, 4);
            bytes[20] = (byte)(id >> 24);
            bytes[21] = (byte)(id >> 16);
            bytes[22] = (byte)(id >> 8);
            bytes[23] = (byte)id;
            return bytes;
        }

        public static string Hex(byte[] bytes)
        {
            return BitConverter.ToString(bytes).Replace("-", "");
        }

        /// <summary>The node an entry ID names in this store; throws as MAPI does when there is none.</summary>
        public T Find<T>(string entryID) where T : Node
        {
            string hex = Hex(EntryId(0));
            if (entryID == null || entryID.Length != hex.Length || string.Compare(entryID, 0, hex, 0, 40, StringComparison.OrdinalIgnoreCase) != 0) {
                throw HR.Error("MAPI_E_INVALID_ENTRYID", HR.MAPI_E_INVALID_ENTRYID);
            }
            Node node;
            if (!Nodes.TryGetValue(int.Parse(entryID.Substring(40), NumberStyles.HexNumber), out node) || !(node is T)) {
                throw HR.Error("MAPI_E_NOT_FOUND", HR.MAPI_E_NOT_FOUND);
            }
            return (T)node;
        }

        /// <summary>Writes the store to its file; a full disk fails with MAPI_E_NOT_ENOUGH_DISK.</summary>
        public void Commit()
        {
            XElement root = new XElement("pst",
                new XAttribute("uid", Uid.ToString("D")),
                new XAttribute("name", Name),
                new XAttribute("next", _nextId),
                _names.Select(n => new XElement("named", new XAttribute("key", n.Key), new XAttribute("id", n.Value))),
                Defaults.Select(d => new XElement("default", new XAttribute("kind", d.Key), new XAttribute("folder", d.Value))),
                WriteFolder(Root));
            string temp = Path + ".tmp";
            try {
                new XDocument(root).Save(temp);
                File.Delete(Path);
                File.Move(temp, Path);
            } catch (IOException ex) when ((ex.HResult & 0xFFFF) == 39 || (ex.HResult & 0xFFFF) == 112) {
                try { File.Delete(temp); } catch (IOException) { }
                throw new COMException("MAPI_E_NOT_ENOUGH_DISK: " + ex.Message, HR.MAPI_E_NOT_ENOUGH_DISK);
            }
            FileInfo info = new FileInfo(Path);
            _stampTime = info.LastWriteTimeUtc;
            _stampLength = info.Length;
        }

        private static IEnumerable<XElement> WriteProps(Dictionary<int, object> props)
        {
            return props.Select(p => p.Value is string[] || p.Value is int[]
                ? new XElement("p", new XAttribute("t", p.Key.ToString("X8")), ((IEnumerable)p.Value).Cast<object>().Select(v => new XElement("v", Convert.ToString(v, CultureInfo.InvariantCulture))))
                : new XElement("p", new XAttribute("t", p.Key.ToString("X8")), Tag.Write(p.Key, p.Value)));
        }

        private static XElement WriteFolder(FolderNode folder)
        {
            return new XElement("folder",
                new XAttribute("id", folder.Id),
                new XAttribute("type", folder.ItemType),
                WriteProps(folder.Props),
                folder.Items.Concat(folder.Hidden).Select(m => new XElement("message", new XAttribute("id", m.Id), new XAttribute("associated", m.Associated ? 1 : 0), WriteProps(m.Props))),
                folder.Children.Select(WriteFolder));
        }

        private static PstFile Load(string path)
        {
            XElement root = XDocument.Load(path).Root;
            PstFile pst = new PstFile {
                Path = path,
                Uid = new Guid((string)root.Attribute("uid")),
                Name = (string)root.Attribute("name"),
                _nextId = (int)root.Attribute("next")
            };
            foreach (XElement n in root.Elements("named")) pst._names[(string)n.Attribute("key")] = (int)n.Attribute("id");
            foreach (XElement d in root.Elements("default")) pst.Defaults[(int)d.Attribute("kind")] = (int)d.Attribute("folder");
            pst.Root = pst.ReadFolder(root.Element("folder"), null);
            FileInfo info = new FileInfo(path);
            pst._stampTime = info.LastWriteTimeUtc;
            pst._stampLength = info.Length;
            return pst;
        }

        private static void ReadProps(XElement element, Dictionary<int, object> props)
        {
            foreach (XElement p in element.Elements("p")) {
                int tag = int.Parse((string)p.Attribute("t"), NumberStyles.HexNumber);
                int type = tag & 0xFFFF;
                if (type == 0x1003) props[tag] = p.Elements("v").Select(v => int.Parse(v.Value, CultureInfo.InvariantCulture)).ToArray();
                else if (type == 0x101F) props[tag] = p.Elements("v").Select(v => v.Value).ToArray();
                else props[tag] = Tag.Read(tag, p.Value);
            }
        }

        private FolderNode ReadFolder(XElement element, FolderNode parent)
        {
            FolderNode folder = (FolderNode)Register(new FolderNode { Id = (int)element.Attribute("id"), ItemType = (int)element.Attribute("type"), Parent = parent });
            ReadProps(element, folder.Props);
            foreach (XElement m in element.Elements("message")) {
                MessageNode message = (MessageNode)Register(new MessageNode { Id = (int)m.Attribute("id"), Associated = (int)m.Attribute("associated") == 1, Parent = folder });
                ReadProps(m, message.Props);
                folder.Contents(message.Associated).Add(message);
            }
            foreach (XElement f in element.Elements("folder")) folder.Children.Add(ReadFolder(f, folder));
            return folder;
        }
    }
}
