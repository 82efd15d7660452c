// Stand-in for the Redemption COM library: the session, its stores and the store objects, over StubStore files.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Redemption.StubStore;

namespace Redemption
{
    /// <summary>Folder kinds of GetDefaultFolder / SetAsDefaultFolder (the Outlook folder numbers).</summary>
    public enum rdoDefaultFolders
    {
        olFolderDeletedItems = 3, olFolderOutbox = 4, olFolderSentMail = 5, olFolderInbox = 6, olFolderCalendar = 9,
        olFolderContacts = 10, olFolderJournal = 11, olFolderNotes = 12, olFolderTasks = 13, olFolderDrafts = 16,
        olFolderLocalFailures = 21, olFolderJunk = 23, olFolderRssFeeds = 25,
    }

    /// <summary>What kind of store: a personal folders file or an Exchange (.ost) store.</summary>
    public enum TxStoreKind
    {
        skPstUnicode = 2, skPrimaryExchangeMailbox = 3,
    }

    /// <summary>
    /// A session: <see cref="Logon"/> opens the stand-in profile's stores, <see cref="LogonPstStore"/> one store file.
    /// </summary>
    public partial class RDOSession
    {
        private RDOStores stores;

        public bool LoggedOn => stores != null;

        /// <summary>The stores of the session (empty before logon).</summary>
        public RDOStores Stores => stores ?? new RDOStores(null);

        /// <summary>Logs on to the profile (the arguments are accepted and not needed).</summary>
        public void Logon(object profileName = null, object password = null, object showDialog = null, object newSession = null, object parentWindowHandle = null, object noMailbox = null)
        {
            stores = new RDOStores(this);
            // A store whose file can't be opened (missing, corrupt, locked) is left out of the session.
            foreach (string path in Profile.StorePaths())
            {
                try
                {
                    stores.List.Add(RDOStore.For(Store.Open(path)));
                }
                catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException)
                {
                }
            }
        }

        /// <summary>
        /// Logs on to one store file, created (empty) when it does not exist, without touching the profile.
        /// </summary>
        public RDOPstStore LogonPstStore(string path, object format = null, object displayName = null, object password = null, object encryption = null)
        {
            Store s = File.Exists(path) ? Store.Open(path) : Store.Create(path, displayName as string);
            stores = new RDOStores(this);
            var store = (RDOPstStore)RDOStore.For(s);
            stores.List.Add(store);
            return store;
        }

        public void Logoff()
        {
            stores = null;
        }
    }

    /// <summary>The stores of a session; the first is the default store.</summary>
    public partial class RDOStores : IEnumerable
    {
        internal readonly List<RDOStore> List = new List<RDOStore>();
        private readonly RDOSession session;

        internal RDOStores(RDOSession session) { this.session = session; }

        public int Count => List.Count;

        public RDOStore DefaultStore => List.FirstOrDefault();

        /// <summary>A store by 1-based index or by display name.</summary>
        public RDOStore this[object index] =>
            index is string name ? List.FirstOrDefault(s => s.Name == name) : List[Convert.ToInt32(index) - 1];

        /// <summary>Adds a store file (created when missing) to the profile and to this session.</summary>
        public RDOPstStore AddPSTStore(string path, object format = null, object displayName = null)
        {
            if (session == null)
                throw new InvalidOperationException("Not logged on");
            Store s = File.Exists(path) ? Store.Open(path) : Store.Create(path, displayName as string);
            Profile.Add(s.FilePath);
            var store = (RDOPstStore)RDOStore.For(s);
            if (!List.Any(x => x.Model == s))
                List.Add(store);
            return store;
        }

        public IEnumerator GetEnumerator() => List.GetEnumerator();
    }

    /// <summary>A message store.</summary>
    public partial class RDOStore
    {
        internal RDOStore(Store model) { Model = model; }

        internal Store Model { get; }

        internal static RDOStore For(Store model) => new RDOPstStore(model);

        public string EntryID => Model.EntryID;

        public string Name => Model.DisplayName;

        public TxStoreKind StoreKind => Model.IsExchange ? TxStoreKind.skPrimaryExchangeMailbox : TxStoreKind.skPstUnicode;

        public RDOFolder IPMRootFolder => new RDOFolder2(this, Model.IpmRoot);

        public RDOFolder GetDefaultFolder(rdoDefaultFolders folderType)
        {
            StoreFolder f = Model.DefaultFolder((int)folderType);
            if (f == null)
                throw new InvalidOperationException("No default folder " + folderType + " (MAPI_E_NOT_FOUND)");
            return new RDOFolder2(this, f);
        }

        public RDOFolder GetFolderFromID(string entryID, object flags = null)
        {
            StoreFolder f = Model.FindFolder(Model.IdOf(entryID));
            if (f == null)
                throw new InvalidOperationException("Folder " + entryID + " not found (MAPI_E_NOT_FOUND)");
            return new RDOFolder2(this, f);
        }

        public RDOMail GetMessageFromID(string entryID, object flags = null)
        {
            StoreItem i = Model.FindItem(Model.IdOf(entryID));
            if (i == null)
                throw new InvalidOperationException("Message " + entryID + " not found (MAPI_E_NOT_FOUND)");
            return new RDOMail(this, i);
        }
    }

    /// <summary>A store file (every stand-in store, .ost files included, is one).</summary>
    public partial class RDOPstStore : RDOStore
    {
        private static readonly object[][] StandardFolders =
        {
            new object[] { "Deleted Items", 3, "IPF.Note" }, new object[] { "Inbox", 6, "IPF.Note" },
            new object[] { "Outbox", 4, "IPF.Note" }, new object[] { "Sent Items", 5, "IPF.Note" },
            new object[] { "Calendar", 9, "IPF.Appointment" }, new object[] { "Contacts", 10, "IPF.Contact" },
            new object[] { "Journal", 11, "IPF.Journal" }, new object[] { "Notes", 12, "IPF.StickyNote" },
            new object[] { "Tasks", 13, "IPF.Task" }, new object[] { "Drafts", 16, "IPF.Note" },
        };

        internal RDOPstStore(Store model) : base(model) { }

        public string PstPath => Model.FilePath;

        /// <summary>Makes the standard default folders exist in the IPM root (a folder of the name is taken as it).</summary>
        public void ValidateIPMTree()
        {
            foreach (object[] d in StandardFolders)
            {
                if (Model.DefaultFolder((int)d[1]) != null)
                    continue;
                StoreFolder f = Model.IpmRoot.Folders.FirstOrDefault(x => string.Equals(x.Name, (string)d[0], StringComparison.OrdinalIgnoreCase))
                    ?? Model.IpmRoot.AddFolder((string)d[0], (string)d[2]);
                f.DefaultFolderKind = (int)d[1];
            }
            Model.Save();
        }
    }
}
