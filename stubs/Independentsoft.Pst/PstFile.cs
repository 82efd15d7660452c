// Stand-in for the Independentsoft.Pst library: reads a store file of the Redemption stand-in (Redemption.StubStore).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Redemption.StubStore;

namespace Independentsoft.Pst
{
    /// <summary>Property tags that can be looked up in a folder's <see cref="Folder.Table"/>.</summary>
    public enum MapiPropertyTag
    {
        PR_ATTR_HIDDEN = 0x10F4000B,
    }

    /// <summary>Flags of <see cref="Item.MessageFlags"/>.</summary>
    public enum MessageFlag
    {
        Read = 0x1, Associated = 0x40,
    }

    /// <summary>Sensitivity of an item (PR_SENSITIVITY 2 is private).</summary>
    public enum Sensitivity
    {
        None = 0, Private = 2,
    }

    /// <summary>
    /// An open store file. A file that another handle holds exclusively throws an IOException; a file that is not
    /// a store file throws an EndOfStreamException.
    /// </summary>
    public partial class PstFile : IDisposable
    {
        private Store store;

        public PstFile(string path)
        {
            store = Store.Open(path);
        }

        /// <summary>The store's root folder (in an .ost file the IPM_SUBTREE folder is below it).</summary>
        public Folder Root => new Folder(store.Root);

        /// <summary>The IPM root folder, the top of the mailbox's folders.</summary>
        public Folder MailboxRoot => new Folder(store.IpmRoot);

        public void Dispose()
        {
            store = null;
        }
    }

    /// <summary>A folder of the store.</summary>
    public partial class Folder
    {
        private readonly StoreFolder model;

        internal Folder(StoreFolder model) { this.model = model; }

        public long Id => model.Id;

        /// <summary>The parent folder's id (0 for the root).</summary>
        public long ParentId => model.Parent?.Id ?? 0;

        public string DisplayName => model.Name;

        public string ContainerClass => model.ContainerClass;

        /// <summary>How many children the folder has: subfolders, items and associated items together.</summary>
        public int ChildrenCount => model.Folders.Count + model.Items.Count + model.HiddenItems.Count;

        /// <summary>The folder's properties.</summary>
        public Table Table => new Table(model);

        /// <summary>The subfolders.</summary>
        public IList<Folder> GetFolders() => GetFolders(false);

        /// <summary>The subfolders, or with recursive every folder below, each parent before its subfolders.</summary>
        public IList<Folder> GetFolders(bool recursive) =>
            (recursive ? model.Descendants() : model.Folders).Select(f => new Folder(f)).ToList();

        /// <summary>The items, then the associated items.</summary>
        public IList<Item> GetItems() => GetItems(0, int.MaxValue);

        /// <summary>The items from position start up to (not including) end, items first, then associated items.</summary>
        public IList<Item> GetItems(int start, int end)
        {
            var all = model.Items.Concat(model.HiddenItems).ToList();
            return all.Skip(start).Take(Math.Max(0, Math.Min(end, all.Count) - start)).Select(i => new Item(i)).ToList();
        }
    }

    /// <summary>A folder's property table.</summary>
    public partial class Table
    {
        internal Table(StoreFolder folder) { Entries = new TableEntries(folder); }

        public TableEntries Entries { get; }
    }

    /// <summary>Property entries by tag; a property the folder does not have gives null.</summary>
    public partial class TableEntries
    {
        private readonly StoreFolder folder;

        internal TableEntries(StoreFolder folder) { this.folder = folder; }

        public TableEntry this[MapiPropertyTag tag] =>
            tag == MapiPropertyTag.PR_ATTR_HIDDEN && folder.Hidden.HasValue ? new TableEntry(folder.Hidden.Value) : null;
    }

    /// <summary>One property value of a table.</summary>
    public partial class TableEntry
    {
        private readonly object value;

        internal TableEntry(object value) { this.value = value; }

        public bool GetBooleanValue() => Convert.ToBoolean(value);
    }

    /// <summary>A message or an associated item.</summary>
    public partial class Item
    {
        private readonly StoreItem model;

        internal Item(StoreItem model) { this.model = model; }

        public long Id => model.Id;

        public string Subject => (string)model.Get(PropTags.PR_SUBJECT);

        public string SenderName => (string)model.Get(PropTags.PR_SENDER_NAME);

        public string MessageClass => (string)model.Get(PropTags.PR_MESSAGE_CLASS);

        /// <summary>PR_MESSAGE_DELIVERY_TIME in local time (DateTime.MinValue when not set).</summary>
        public DateTime MessageDeliveryTime => model.Get(PropTags.PR_MESSAGE_DELIVERY_TIME) is DateTime d ? d.ToLocalTime() : DateTime.MinValue;

        /// <summary>PR_MESSAGE_SIZE, else the size of the item's properties as stored.</summary>
        public int Size => (int?)model.Get(PropTags.PR_MESSAGE_SIZE)
            ?? model.Props.Values.Sum(v => v is byte[] b ? b.Length : Encoding.UTF8.GetByteCount(Convert.ToString(v)) + 8);

        /// <summary>The attachments, each a pair of file name and content.</summary>
        public IList<object> Attachments => model.Attachments.Cast<object>().ToList();

        /// <summary>The flags set in PR_MESSAGE_FLAGS; associated items carry Associated.</summary>
        public MessageFlag[] MessageFlags
        {
            get
            {
                int flags = ((int?)model.Get(PropTags.PR_MESSAGE_FLAGS) ?? 0) | (model.Associated ? PropTags.MsgFlagAssociated : 0);
                return Enum.GetValues(typeof(MessageFlag)).Cast<MessageFlag>().Where(f => (flags & (int)f) != 0).ToArray();
            }
        }

        public Sensitivity Sensitivity => (int?)model.Get(PropTags.PR_SENSITIVITY) == 2 ? Sensitivity.Private : Sensitivity.None;

        /// <summary>Exports the item to a message file (the store file's item form).</summary>
        public void Save(string path)
        {
            model.Export(path);
        }
    }
}
