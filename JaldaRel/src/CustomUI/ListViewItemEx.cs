using System.Windows.Forms;

namespace JaldaRel.CustomUI
{
    /// <summary>
    /// A ListViewItem whose cells can hold controls: the first cell holds the control given to the
    /// constructor, and <see cref="SubItems"/> adds cells with text or with a control. The list view
    /// that shows the item places each cell's <see cref="ListViewSubItemEx.Control"/> over the cell.
    /// </summary>
    public class ListViewItemEx : ListViewItem
    {
        /// <summary>
        /// An item whose first cell holds <paramref name="control"/> and shows its text.
        /// </summary>
        public ListViewItemEx(Control control)
            : base(new ListViewSubItem[] { new ListViewSubItemEx(control) }, -1)
        {
            SubItems = new ListViewSubItemExCollection(this);
        }

        /// <summary>
        /// The item's cells; each one added through it is a <see cref="ListViewSubItemEx"/>.
        /// </summary>
        public new ListViewSubItemExCollection SubItems { get; }

        /// <summary>
        /// Adds cells to a <see cref="ListViewItemEx"/>.
        /// </summary>
        public class ListViewSubItemExCollection
        {
            private readonly ListViewItem _owner;

            internal ListViewSubItemExCollection(ListViewItem owner)
            {
                _owner = owner;
            }

            /// <summary>
            /// Adds a cell that shows <paramref name="text"/>.
            /// </summary>
            public ListViewSubItemEx Add(string text)
            {
                ListViewSubItemEx subItem = new ListViewSubItemEx(text);
                _owner.SubItems.Add(subItem);
                return subItem;
            }

            /// <summary>
            /// Adds a cell that holds <paramref name="control"/>.
            /// </summary>
            public ListViewSubItemEx Add(Control control)
            {
                ListViewSubItemEx subItem = new ListViewSubItemEx(control);
                _owner.SubItems.Add(subItem);
                return subItem;
            }
        }
    }

    /// <summary>
    /// One cell of a <see cref="ListViewItemEx"/>: a text, or a control with the control's text.
    /// </summary>
    public class ListViewSubItemEx : ListViewItem.ListViewSubItem
    {
        public ListViewSubItemEx(string text)
        {
            Text = text;
        }

        public ListViewSubItemEx(Control control)
        {
            Control = control;
            Text = control?.Text;
        }

        /// <summary>
        /// The control the cell holds, or null for a text cell.
        /// </summary>
        public Control Control { get; }
    }
}
