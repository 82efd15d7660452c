// Stand-in for the Redemption COM library: messages and item collections, over StubStore files.
using System;
using System.Collections;
using System.Linq;
using Redemption.StubStore;

namespace Redemption
{
    /// <summary>MAPI property tags (used only as a typed tag number).</summary>
    public enum MAPITags
    {
    }

    /// <summary>The items (or the associated items) of a folder.</summary>
    public partial class RDOItems : IEnumerable
    {
        private readonly RDOFolder folder;
        private readonly bool associated;

        internal RDOItems(RDOFolder folder, bool associated)
        {
            this.folder = folder;
            this.associated = associated;
        }

        private System.Collections.Generic.List<StoreItem> List => associated ? folder.Model.HiddenItems : folder.Model.Items;

        public int Count => List.Count;

        /// <summary>A table over the items: columns, filter and sort are set on it before its rows are read.</summary>
        public MAPITable MAPITable => new MAPITable(folder.Model, associated);

        /// <summary>A new message of the class (IPM.Note when none); it joins the folder when saved.</summary>
        public RDOMail Add(object type = null)
        {
            var item = new StoreItem(folder.Model.Store) { Id = folder.Model.Store.NewId(), Associated = associated };
            item.Set(PropTags.PR_MESSAGE_CLASS, type as string ?? "IPM.Note");
            item.Set(PropTags.PR_MESSAGE_FLAGS, PropTags.MsgFlagRead | PropTags.MsgFlagUnsent | (associated ? PropTags.MsgFlagAssociated : 0));
            return new RDOMail(folder.StoreObject, item) { Target = folder.Model };
        }

        public IEnumerator GetEnumerator()
        {
            lock (folder.Model.Store)
                return List.ToList().Select(i => new RDOMail(folder.StoreObject, i)).ToList().GetEnumerator();
        }
    }

    /// <summary>A message: typed properties over its MAPI properties, which <see cref="Fields"/> reads and writes by tag.</summary>
    public partial class RDOMail
    {
        internal RDOMail(RDOStore store, StoreItem model)
        {
            StoreObject = store;
            Model = model;
        }

        internal RDOStore StoreObject { get; }
        internal StoreItem Model { get; }
        /// <summary>The folder a new message joins on Save.</summary>
        internal StoreFolder Target { get; set; }

        public string EntryID => Model.EntryID;

        /// <summary>Properties by tag (an Integer or MAPITags); a missing one reads as null, null removes one.</summary>
        public MailFields Fields => new MailFields(Model);

        public string MessageClass
        {
            get { return (string)Model.Get(PropTags.PR_MESSAGE_CLASS); }
            set { Model.Set(PropTags.PR_MESSAGE_CLASS, value); }
        }

        public string Subject
        {
            get { return (string)Model.Get(PropTags.PR_SUBJECT); }
            set { Model.Set(PropTags.PR_SUBJECT, value); }
        }

        public bool UnRead
        {
            get { return (Flags & PropTags.MsgFlagRead) == 0; }
            set { Flags = value ? Flags & ~PropTags.MsgFlagRead : Flags | PropTags.MsgFlagRead; }
        }

        public bool Sent
        {
            get { return (Flags & PropTags.MsgFlagUnsent) == 0; }
            set { Flags = value ? Flags & ~PropTags.MsgFlagUnsent : Flags | PropTags.MsgFlagUnsent; }
        }

        /// <summary>PR_CLIENT_SUBMIT_TIME in local time (4501-01-01 when not set).</summary>
        public DateTime SentOn
        {
            get { return LocalDate(PropTags.PR_CLIENT_SUBMIT_TIME); }
            set { Model.Set(PropTags.PR_CLIENT_SUBMIT_TIME, value); }
        }

        /// <summary>PR_LAST_MODIFICATION_TIME in local time, set by Save.</summary>
        public DateTime LastModificationTime => LocalDate(PropTags.PR_LAST_MODIFICATION_TIME);

        /// <summary>PR_SENSITIVITY: 0 normal, 1 personal, 2 private, 3 confidential.</summary>
        public int Sensitivity
        {
            get { return (int?)Model.Get(PropTags.PR_SENSITIVITY) ?? 0; }
            set { Model.Set(PropTags.PR_SENSITIVITY, value); }
        }

        /// <summary>The task status (named property 0x8101 of the task property set; 0 when not set).</summary>
        public int Status => (int?)Model.Get((Model.Store.GetNamedId(new Guid("00062003-0000-0000-C000-000000000046"), 0x8101) << 16) | 3) ?? 0;

        private int Flags
        {
            get { return (int?)Model.Get(PropTags.PR_MESSAGE_FLAGS) ?? 0; }
            set { Model.Set(PropTags.PR_MESSAGE_FLAGS, value); }
        }

        private DateTime LocalDate(int tag)
        {
            object d = Model.Get(tag);
            return d == null ? PropTags.NoDate : ((DateTime)d).ToLocalTime();
        }

        /// <summary>Marks the message read.</summary>
        public void MarkRead(bool suppressReceipt = false)
        {
            UnRead = false;
        }

        /// <summary>Copies all properties onto another message (not saved).</summary>
        public void CopyTo(RDOMail target)
        {
            Model.CopyPropsTo(target.Model);
        }

        /// <summary>Reads an exported message file into this message (not saved).</summary>
        public void Import(string path, object type = null)
        {
            Model.Import(path);
        }

        /// <summary>Stamps the modification time, adds a new message to its folder and writes the store.</summary>
        public void Save()
        {
            DateTime now = DateTime.UtcNow;
            Model.Set(PropTags.PR_LAST_MODIFICATION_TIME, now);
            if (Model.Get(PropTags.PR_CREATION_TIME) == null)
                Model.Set(PropTags.PR_CREATION_TIME, now);
            lock (Model.Store)
            {
                if (Model.Folder == null && Target != null)
                {
                    Model.Folder = Target;
                    (Model.Associated ? Target.HiddenItems : Target.Items).Add(Model);
                }
            }
            Model.Store.Save();
        }

        /// <summary>Deletes the message; flag 1 moves it to the Deleted Items folder when the store has one.</summary>
        public void Delete(object deleteFlags = null)
        {
            StoreFolder folder = Model.Folder;
            if (folder == null)
                return;
            StoreFolder deleted = Model.Store.DefaultFolder((int)rdoDefaultFolders.olFolderDeletedItems);
            lock (Model.Store)
            {
                (Model.Associated ? folder.HiddenItems : folder.Items).Remove(Model);
                Model.Folder = null;
                if (deleteFlags is IConvertible && Convert.ToInt32(deleteFlags) == 1 && deleted != null && deleted != folder)
                {
                    Model.Folder = deleted;
                    (Model.Associated ? deleted.HiddenItems : deleted.Items).Add(Model);
                }
            }
            Model.Store.Save();
        }
    }

    /// <summary>Message properties by tag.</summary>
    public partial class MailFields
    {
        private readonly StoreItem item;

        internal MailFields(StoreItem item) { this.item = item; }

        public object this[object tag]
        {
            get { return item.Get(PropTags.ToTag(tag)); }
            set { item.Set(PropTags.ToTag(tag), value); }
        }
    }
}
