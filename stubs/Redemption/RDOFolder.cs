// Stand-in for the Redemption COM library: folders and folder collections, over StubStore files.
using System;
using System.Collections;
using System.Linq;
using Redemption.StubStore;

namespace Redemption
{
    /// <summary>A folder of a store.</summary>
    public partial class RDOFolder
    {
        private RDOItems items, hiddenItems;

        internal RDOFolder(RDOStore store, StoreFolder model)
        {
            StoreObject = store;
            Model = model;
        }

        internal RDOStore StoreObject { get; }
        internal StoreFolder Model { get; }

        public string EntryID => Model.EntryID;

        public RDOStore Store => StoreObject;

        /// <summary>The folder name; renaming to the name of a sibling throws.</summary>
        public string Name
        {
            get { return Model.Name; }
            set
            {
                Model.Parent?.CheckName(value, Model);
                Model.Name = value;
                Model.Store.Save();
            }
        }

        /// <summary>0 mail, 1 appointment, 2 contact, 3 task, 4 journal, 5 note, 6 post.</summary>
        public int DefaultItemType => Model.DefaultItemType;

        public string DefaultMessageClass =>
            new[] { "IPM.Note", "IPM.Appointment", "IPM.Contact", "IPM.Task", "IPM.Activity", "IPM.StickyNote", "IPM.Post" }[Model.DefaultItemType];

        /// <summary>The parent folder (an RDOFolder2), or null for the store's root folder.</summary>
        public object Parent => Model.Parent == null ? null : new RDOFolder2(StoreObject, Model.Parent);

        public RDOFolders Folders => new RDOFolders(this);

        public RDOItems Items => items ?? (items = new RDOItems(this, false));

        public RDOItems HiddenItems => hiddenItems ?? (hiddenItems = new RDOItems(this, true));

        /// <summary>Folder properties: PR_ATTR_HIDDEN, PR_DISPLAY_NAME, PR_CONTAINER_CLASS (null when not set).</summary>
        public FolderFields Fields => new FolderFields(Model);

        /// <summary>The property tag (id in the high word, type 0) of a named property of the folder's store.</summary>
        public int GetIDsFromNames(string guid, object id, object create = null) =>
            Model.Store.GetNamedId(new Guid(guid), Convert.ToInt32(id)) << 16;

        /// <summary>Moves the folder under another folder of the same store.</summary>
        public RDOFolder MoveTo(RDOFolder destinationFolder)
        {
            StoreFolder target = destinationFolder.Model;
            if (target.Store != Model.Store)
                throw new NotSupportedException("The stand-in moves folders only inside one store");
            target.CheckName(Model.Name, Model);
            Model.Parent.Folders.Remove(Model);
            target.Folders.Add(Model);
            Model.Parent = target;
            Model.Store.Save();
            return this;
        }

        /// <summary>Deletes the folder with its items and subfolders.</summary>
        public void Delete()
        {
            Model.Parent.Folders.Remove(Model);
            Model.Store.Save();
        }
    }

    /// <summary>A folder with its path and default-folder setting (every stand-in folder is one).</summary>
    public partial class RDOFolder2 : RDOFolder
    {
        internal RDOFolder2(RDOStore store, StoreFolder model) : base(store, model) { }

        /// <summary>"\\Store name\Folder\Subfolder" below the IPM root; the IPM root and the store root are "\\Store name".</summary>
        public string FolderPath
        {
            get
            {
                string path = "";
                for (StoreFolder f = Model; f.Parent != null && !f.IsIpmRoot; f = f.Parent)
                    path = "\\" + f.Name + path;
                return "\\\\" + Model.Store.DisplayName + path;
            }
        }

        /// <summary>Makes this folder the store's default folder of the kind.</summary>
        public void SetAsDefaultFolder(rdoDefaultFolders folderType)
        {
            StoreFolder old = Model.Store.DefaultFolder((int)folderType);
            if (old != null)
                old.DefaultFolderKind = 0;
            Model.DefaultFolderKind = (int)folderType;
            Model.Store.Save();
        }
    }

    /// <summary>Read-only folder properties by tag.</summary>
    public partial class FolderFields
    {
        private readonly StoreFolder folder;

        internal FolderFields(StoreFolder folder) { this.folder = folder; }

        public object this[object tag]
        {
            get
            {
                switch ((int)((uint)PropTags.ToTag(tag) >> 16))
                {
                    case 0x10F4: return folder.Hidden;
                    case 0x3001: return folder.Name;
                    case 0x3613: return folder.ContainerClass;
                    default: return null;
                }
            }
        }
    }

    /// <summary>The subfolders of a folder.</summary>
    public partial class RDOFolders : IEnumerable
    {
        private readonly RDOFolder parent;

        internal RDOFolders(RDOFolder parent) { this.parent = parent; }

        public int Count => parent.Model.Folders.Count;

        /// <summary>A subfolder by 1-based index (out of range throws) or by name (null when missing).</summary>
        public RDOFolder this[object index]
        {
            get
            {
                StoreFolder f = index is string name
                    ? parent.Model.Folders.FirstOrDefault(x => string.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
                    : parent.Model.Folders[Convert.ToInt32(index) - 1];
                return f == null ? null : new RDOFolder2(parent.StoreObject, f);
            }
        }

        /// <summary>
        /// Adds a subfolder. The type is a container class ("IPF.Task") or a default folder number (9 = calendar, ...);
        /// none gives IPF.Note.
        /// </summary>
        public RDOFolder Add(string name, object type = null)
        {
            string containerClass = type as string;
            if (containerClass == null && type is IConvertible)
            {
                switch (Convert.ToInt32(type))
                {
                    case 9: containerClass = "IPF.Appointment"; break;
                    case 10: containerClass = "IPF.Contact"; break;
                    case 11: containerClass = "IPF.Journal"; break;
                    case 12: containerClass = "IPF.StickyNote"; break;
                    case 13: containerClass = "IPF.Task"; break;
                }
            }
            StoreFolder f = parent.Model.AddFolder(name, containerClass ?? "IPF.Note");
            parent.Model.Store.Save();
            return new RDOFolder2(parent.StoreObject, f);
        }

        public IEnumerator GetEnumerator() =>
            parent.Model.Folders.ToList().Select(f => new RDOFolder2(parent.StoreObject, f)).GetEnumerator();
    }
}
