// Stand-in for the Outlook interop assembly: the stand-in profile's stores (Redemption.StubStore) as Outlook sees them; no UI.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Redemption.StubStore;

namespace Microsoft.Office.Interop.Outlook
{
    /// <summary>Default folder kinds.</summary>
    public enum OlDefaultFolders
    {
        olFolderInbox = 6,
    }

    /// <summary>
    /// Outlook. Every instance is the same running Outlook: the explorers it opened are shared by the process.
    /// </summary>
    public partial class Application
    {
        private static readonly List<Explorer> Explorers = new List<Explorer>();

        /// <summary>The MAPI namespace over the profile (any name gives it).</summary>
        public NameSpace GetNamespace(string type) => new NameSpace();

        /// <summary>The last explorer opened, or null when none is open.</summary>
        public Explorer ActiveExplorer()
        {
            lock (Explorers)
                return Explorers.LastOrDefault();
        }

        internal static void Opened(Explorer explorer)
        {
            lock (Explorers)
                Explorers.Add(explorer);
        }
    }

    /// <summary>The creatable form of <see cref="Application"/>.</summary>
    public partial class ApplicationClass : Application
    {
    }

    /// <summary>The profile's stores, read from the stand-in profile file.</summary>
    public partial class NameSpace
    {
        /// <summary>One top folder per store of the profile, named as the store.</summary>
        public Folders Folders => new Folders(Profile.StorePaths().Select(p => (MAPIFolder)new Folder(Store.Open(p).IpmRoot, this)));

        /// <summary>The default store's folder of the kind (the default store is the profile's first).</summary>
        public MAPIFolder GetDefaultFolder(OlDefaultFolders folderType)
        {
            string path = Profile.StorePaths().FirstOrDefault();
            if (path == null)
                throw new InvalidOperationException("The profile has no store");
            Store store = Store.Open(path);
            StoreFolder f = store.DefaultFolder((int)folderType);
            if (f == null)
                throw new InvalidOperationException("The default store has no default folder " + folderType);
            return new Folder(f, new Folder(store.IpmRoot, this));
        }
    }

    /// <summary>A folder of a store.</summary>
    public partial class MAPIFolder
    {
        internal MAPIFolder(StoreFolder model, object parent)
        {
            Model = model;
            Parent = parent;
        }

        internal StoreFolder Model { get; }

        /// <summary>The folder name; a store's top folder has the store's display name.</summary>
        public string Name => Model.IsIpmRoot ? Model.Store.DisplayName : Model.Name;

        /// <summary>The parent folder, or the NameSpace for a store's top folder.</summary>
        public object Parent { get; }

        public Folders Folders => new Folders(Model.Folders.Select(f => (MAPIFolder)new Folder(f, this)));
    }

    /// <summary>A folder that can be shown in an explorer.</summary>
    public partial class Folder : MAPIFolder
    {
        internal Folder(StoreFolder model, object parent) : base(model, parent) { }

        /// <summary>Opens an explorer (a recorded one, no window) showing this folder.</summary>
        public Explorer GetExplorer(object displayMode = null)
        {
            var explorer = new Explorer { CurrentFolder = this };
            Application.Opened(explorer);
            return explorer;
        }
    }

    /// <summary>Folders of a folder or of the namespace.</summary>
    public partial class Folders : IEnumerable
    {
        private readonly List<MAPIFolder> list;

        internal Folders(IEnumerable<MAPIFolder> folders) { list = folders.ToList(); }

        public int Count => list.Count;

        public IEnumerator GetEnumerator() => list.GetEnumerator();
    }

    /// <summary>
    /// An explorer. It shows nothing: it records each folder it was set to show (<see cref="ShownFolders"/>) and
    /// how often it was activated.
    /// </summary>
    public partial class Explorer
    {
        private MAPIFolder current;

        /// <summary>Every folder the explorer was set to show, in order (selecting a folder expands its tree).</summary>
        public List<MAPIFolder> ShownFolders { get; } = new List<MAPIFolder>();

        /// <summary>How many times <see cref="Activate"/> was called.</summary>
        public int ActivateCount { get; private set; }

        public MAPIFolder CurrentFolder
        {
            get { return current; }
            set
            {
                current = value;
                ShownFolders.Add(value);
            }
        }

        public void Activate()
        {
            ActivateCount++;
        }
    }
}
