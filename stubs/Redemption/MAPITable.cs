// Stand-in for the Redemption COM library: item tables (columns, filter, sort, rows) and MAPI utilities.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Redemption.StubStore;

namespace Redemption
{
    /// <summary>
    /// A table over a folder's items. Set <see cref="Columns"/>, optionally <see cref="Filter"/> and <see cref="Sort"/>,
    /// then <see cref="GoToFirst"/> and <see cref="GetRow"/> until it gives null. A cell holds the property's value
    /// (dates in UTC, EntryIDs as bytes) or the integer MAPI_E_NOT_FOUND (-2147221233) when the item lacks it.
    /// </summary>
    public partial class MAPITable
    {
        private readonly StoreFolder folder;
        private readonly bool associated;
        private int[] sortTags = new int[0];
        private bool[] sortDescending = new bool[0];
        private List<object[]> rows;
        private int position;

        /// <summary>A table over nothing (its rows are empty).</summary>
        public MAPITable() { }

        internal MAPITable(StoreFolder folder, bool associated)
        {
            this.folder = folder;
            this.associated = associated;
        }

        /// <summary>The column tags (an Integer array or an array of tag values).</summary>
        public object Columns { get; set; }

        public TableFilter Filter { get; } = new TableFilter();

        /// <summary>Sorts on the tags in order; each descending flag (missing ones: ascending) goes with its tag.</summary>
        public void Sort(object columns, object descending = null)
        {
            sortTags = ToArray(columns).Select(PropTags.ToTag).ToArray();
            sortDescending = ToArray(descending).Select(d => Convert.ToBoolean(d, CultureInfo.InvariantCulture)).ToArray();
            rows = null;
        }

        /// <summary>Reads the items (filtered and sorted) and goes to the first row.</summary>
        public void GoToFirst()
        {
            rows = new List<object[]>();
            position = 0;
            if (folder == null)
                return;
            List<StoreItem> items;
            lock (folder.Store)
                items = (associated ? folder.HiddenItems : folder.Items).ToList();
            items = items.Where(Filter.Matches).ToList();
            items.Sort(CompareItems);
            int[] columns = ToArray(Columns).Select(PropTags.ToTag).ToArray();
            foreach (StoreItem item in items)
                rows.Add(columns.Select(c => item.Get(c) ?? (object)PropTags.NotFound).ToArray());
        }

        /// <summary>The next row (an object array in column order), or null after the last one.</summary>
        public object GetRow()
        {
            if (rows == null)
                GoToFirst();
            return position < rows.Count ? rows[position++] : null;
        }

        private int CompareItems(StoreItem a, StoreItem b)
        {
            for (int i = 0; i < sortTags.Length; i++)
            {
                int c = TableFilter.CompareValues(a.Get(sortTags[i]), b.Get(sortTags[i]));
                if (c != 0)
                    return i < sortDescending.Length && sortDescending[i] ? -c : c;
            }
            return a.Id.CompareTo(b.Id);
        }

        private static IEnumerable<object> ToArray(object value) =>
            value == null || value is System.Reflection.Missing ? new object[0]
            : value is IEnumerable e && !(value is string) ? e.Cast<object>() : new[] { value };
    }

    /// <summary>
    /// The restriction of a table: a row is kept when every condition holds. A condition on a property that the item
    /// does not have holds only when it was added with whenMissing true.
    /// </summary>
    public partial class TableFilter
    {
        private readonly List<Tuple<int, string, object, bool>> conditions = new List<Tuple<int, string, object, bool>>();

        /// <summary>Removes every condition.</summary>
        public void Clear()
        {
            conditions.Clear();
        }

        /// <summary>Adds a condition "property relation value"; relation is one of = &lt;&gt; &lt; &lt;= &gt; &gt;=.</summary>
        public void Add(object propTag, string relation, object value, bool whenMissing = false)
        {
            if (!new[] { "=", "<>", "<", "<=", ">", ">=" }.Contains(relation))
                throw new ArgumentException("Unknown relation " + relation, nameof(relation));
            int tag = PropTags.ToTag(propTag);
            conditions.Add(Tuple.Create(tag, relation, PropTags.Coerce(tag, value), whenMissing));
        }

        internal bool Matches(StoreItem item)
        {
            foreach (var c in conditions)
            {
                object v = item.Get(c.Item1);
                if (v == null)
                {
                    if (!c.Item4) return false;
                    continue;
                }
                int r = CompareValues(v, c.Item3);
                bool holds = c.Item2 == "=" ? r == 0 : c.Item2 == "<>" ? r != 0 : c.Item2 == "<" ? r < 0
                    : c.Item2 == "<=" ? r <= 0 : c.Item2 == ">" ? r > 0 : r >= 0;
                if (!holds) return false;
            }
            return true;
        }

        /// <summary>Orders two cell values: missing first, text by the current culture, numbers and dates by value.</summary>
        internal static int CompareValues(object a, object b)
        {
            if (a == null || b == null)
                return a == null ? (b == null ? 0 : -1) : 1;
            if (a is string sa && b is string sb)
                return string.Compare(sa, sb, StringComparison.CurrentCulture);
            if (a is byte[] ba && b is byte[] bb)
                return string.CompareOrdinal(PropTags.BytesToHex(ba), PropTags.BytesToHex(bb));
            if (a.GetType() == b.GetType() && a is IComparable ca)
                return ca.CompareTo(b);
            if (a is IConvertible && b is IConvertible && !(a is string) && !(b is string) && !(a is DateTime) && !(b is DateTime))
                return Convert.ToDouble(a, CultureInfo.InvariantCulture).CompareTo(Convert.ToDouble(b, CultureInfo.InvariantCulture));
            return string.CompareOrdinal(a.GetType().Name, b.GetType().Name);
        }
    }

    /// <summary>MAPI helper functions.</summary>
    public partial class MAPIUtils
    {
        /// <summary>Bytes (an EntryID) as a string of hex digits.</summary>
        public string HrArrayToString(object value) =>
            value is byte[] bytes ? PropTags.BytesToHex(bytes) : Convert.ToString(value, CultureInfo.InvariantCulture);

        /// <summary>A local time as UTC.</summary>
        public DateTime HrLocalToGMT(DateTime value) => value.ToUniversalTime();
    }

    /// <summary>The creatable form of <see cref="MAPIUtils"/>.</summary>
    public partial class MAPIUtilsClass : MAPIUtils
    {
    }
}
