// Stand-in for the Redemption (Outlook MAPI) COM library: contents and hierarchy tables, their filter,
// and MAPIUtils. Rows hold dates in UTC; a property a row lacks reads as the Int32 MAPI_E_NOT_FOUND.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Redemption
{
    public class MAPITable : _IMAPITable
    {
        private readonly Func<List<Node>> _source;
        private int[] _columns;
        private int[] _sort = new int[0];
        private bool[] _descending = new bool[0];
        private List<Node> _rows;
        private int _position;

        /// <summary>A table over nothing, as a placeholder until one is taken from a folder.</summary>
        public MAPITable() : this(() => new List<Node>(), Tag.PR_DISPLAY_NAME)
        {
        }

        internal MAPITable(Func<List<Node>> source, int nameColumn)
        {
            _source = source;
            _columns = new[] { Tag.PR_ENTRYID, nameColumn };
            Filter = new TableFilter(this);
        }

        /// <summary>The property tags each row holds, in order.</summary>
        public object Columns
        {
            get { lock (PstFile.Gate) return _columns.Clone(); }
            set { lock (PstFile.Gate) _columns = Ints(value); }
        }

        /// <summary>The table's restriction; it applies once Filter.Restrict is called.</summary>
        public TableFilter Filter { get; private set; }

        /// <summary>
        /// Sorts on one tag or an array of tags. Descending is a Boolean or an array of them; keys
        /// without a flag sort ascending. Rows equal on every key keep their folder order.
        /// </summary>
        public void Sort(object Property, object Descending = null)
        {
            lock (PstFile.Gate) {
                _sort = Ints(Property);
                _descending = Descending == null || Descending is System.Reflection.Missing ? new bool[0]
                    : Descending is IEnumerable ? ((IEnumerable)Descending).Cast<object>().Select(Convert.ToBoolean).ToArray()
                    : new[] { Convert.ToBoolean(Descending) };
                _rows = null;
            }
        }

        public void GoToFirst()
        {
            lock (PstFile.Gate) {
                _rows = Nodes();
                _position = 0;
            }
        }

        /// <summary>The row at the cursor as an array of the column values, moving on; null past the last row.</summary>
        public object GetRow()
        {
            lock (PstFile.Gate) {
                if (_rows == null) GoToFirst();
                if (_position >= _rows.Count) return null;
                Node node = _rows[_position++];
                return _columns.Select(c => {
                    object value = node.Get(c);
                    return value == null ? HR.MAPI_E_NOT_FOUND : value is Array ? ((Array)value).Clone() : value;
                }).ToArray();
            }
        }

        /// <summary>The rows that pass the filter, in sort order.</summary>
        internal List<Node> Nodes()
        {
            lock (PstFile.Gate) {
                IEnumerable<Node> rows = _source().Where(n => Filter.Active == null || Filter.Active.Matches(n));
                if (_sort.Length == 0) return rows.ToList();
                return rows.OrderBy(n => n, Comparer<Node>.Create((a, b) => {
                    for (int i = 0; i < _sort.Length; i++) {
                        int order = Tag.Compare(a.Get(_sort[i]), b.Get(_sort[i]));
                        if (order != 0) return i < _descending.Length && _descending[i] ? -order : order;
                    }
                    return 0;
                })).ToList();
            }
        }

        internal void Reset()
        {
            _rows = null;
        }

        private static int[] Ints(object value)
        {
            if (value is IEnumerable) return ((IEnumerable)value).Cast<object>().Select(Convert.ToInt32).ToArray();
            return new[] { Convert.ToInt32(value) };
        }
    }

    /// <summary>
    /// The restriction of a table: SetKind starts it, Add and SetKind of a restriction build it, Restrict
    /// applies it and Clear drops it.
    /// </summary>
    public class TableFilter
    {
        private readonly MAPITable _table;

        internal TableFilter(MAPITable table)
        {
            _table = table;
        }

        internal Restriction Active;

        public Restriction Restriction { get; private set; }

        public Restriction SetKind(RestrictionKind Kind)
        {
            Restriction = new Restriction(Kind);
            return Restriction;
        }

        public void Restrict()
        {
            lock (PstFile.Gate) {
                Active = Restriction;
                _table.Reset();
            }
        }

        public void Clear()
        {
            lock (PstFile.Gate) {
                Restriction = null;
                Active = null;
                _table.Reset();
            }
        }
    }

    /// <summary>
    /// One node of a restriction: RES_AND and RES_OR hold the restrictions Add makes, RES_NOT the one its
    /// SetKind makes; RES_PROPERTY compares property ulPropTag with lpProp by relop (a missing property
    /// fails); RES_EXIST passes when the row has ulPropTag.
    /// </summary>
    public class Restriction
    {
        private readonly List<Restriction> _children = new List<Restriction>();

        internal Restriction(RestrictionKind kind)
        {
            Kind = kind;
        }

        public RestrictionKind Kind { get; private set; }
        public int ulPropTag { get; set; }
        public RestrictionRelOp relop { get; set; }
        public object lpProp { get; set; }

        public Restriction Add(RestrictionKind Kind)
        {
            Restriction child = new Restriction(Kind);
            _children.Add(child);
            return child;
        }

        public Restriction SetKind(RestrictionKind Kind)
        {
            _children.Clear();
            return Add(Kind);
        }

        internal bool Matches(Node node)
        {
            switch (Kind) {
                case RestrictionKind.RES_AND: return _children.All(c => c.Matches(node));
                case RestrictionKind.RES_OR: return _children.Any(c => c.Matches(node));
                case RestrictionKind.RES_NOT: return !_children.All(c => c.Matches(node));
                case RestrictionKind.RES_EXIST: return node.Get(ulPropTag) != null;
            }
            object value = node.Get(ulPropTag);
            if (value == null) return false;
            int order = Tag.Compare(value, Tag.Coerce(ulPropTag, lpProp));
            switch (relop) {
                case RestrictionRelOp.RELOP_LT: return order < 0;
                case RestrictionRelOp.RELOP_LE: return order <= 0;
                case RestrictionRelOp.RELOP_GT: return order > 0;
                case RestrictionRelOp.RELOP_GE: return order >= 0;
                case RestrictionRelOp.RELOP_EQ: return order == 0;
                default: return order != 0;
            }
        }
    }

    public class MAPIUtils : IMAPIUtils
    {
        /// <summary>A binary value (an entry ID) as upper-case hex, as EntryID properties give it.</summary>
        public string HrArrayToString(object Value)
        {
            return PstFile.Hex((byte[])Value);
        }

        public DateTime HrLocalToGMT(DateTime Value)
        {
            return Tag.ToUtc(Value);
        }

        /// <summary>A property of a folder or message (its MAPIOBJECT); fails when missing.</summary>
        public object HrGetOneProp(object MAPIProp, int PropTag)
        {
            object value = MAPIProp is RDOFolder ? ((RDOFolder)MAPIProp)[PropTag] : ((RDOMail)MAPIProp)[PropTag];
            if (value == null) throw HR.Error("MAPI_E_NOT_FOUND", HR.MAPI_E_NOT_FOUND);
            return value;
        }

        public void Cleanup()
        {
        }
    }

    public class MAPIUtilsClass : MAPIUtils
    {
    }
}
