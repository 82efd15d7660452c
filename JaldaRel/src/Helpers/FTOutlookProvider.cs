using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Globalization;
using JaldaRel.OutlookFilters;
using Redemption;

namespace JaldaRel.Helpers
{
    /// <summary>
    /// Helpers over Outlook folders and their paths.
    /// </summary>
    public static class FTOutlookProvider
    {
        /// <summary>
        /// The folder path without its first element (the store or top folder name): "mail\Inbox\Sub",
        /// "\\Store\Inbox\Sub" (a store folder path) and "\Inbox\Sub" all give "Inbox\Sub"; a path with
        /// nothing below the top name gives an empty string.
        /// </summary>
        public static string PathWithoutTopName(string path)
        {
            if (string.IsNullOrEmpty(path))
            {
                return string.Empty;
            }

            if (path.StartsWith(@"\\"))
            {
                path = path.Substring(2);
            }

            int separator = path.IndexOf('\\');
            return separator < 0 ? string.Empty : path.Substring(separator + 1);
        }

        /// <summary>
        /// PR_ATTR_HIDDEN of a folder.
        /// </summary>
        private const int PrAttrHidden = 0x10F4000B;

        /// <summary>
        /// PR_SENSITIVITY of an item, and its value for a private item.
        /// </summary>
        private const int PrSensitivity = 0x00360003;
        private const int SensitivityPrivate = 2;

        /// <summary>
        /// The item columns that <see cref="GetFolderHash"/> covers: PR_ENTRYID, PR_LAST_MODIFICATION_TIME
        /// and PR_MESSAGE_FLAGS (the read state).
        /// </summary>
        private static readonly int[] HashColumns = { 0x0FFF0102, FTFilter.PrLastModificationTime, 0x0E070003 };

        /// <summary>
        /// Property type PT_SYSTIME, added to a named property's tag.
        /// </summary>
        private const int PtSystime = 0x0040;

        /// <summary>
        /// The default folder names a SkipFolders entry may hold, e.g. "{olFolderInbox}\Old", with their
        /// default folder kinds.
        /// </summary>
        private static readonly Dictionary<string, rdoDefaultFolders> DefaultFolderTokens = new Dictionary<string, rdoDefaultFolders>
        {
            { "{olFolderCalendar}", rdoDefaultFolders.olFolderCalendar }, { "{olFolderContacts}", rdoDefaultFolders.olFolderContacts },
            { "{olFolderDrafts}", rdoDefaultFolders.olFolderDrafts }, { "{olFolderInbox}", rdoDefaultFolders.olFolderInbox },
            { "{olFolderJournal}", rdoDefaultFolders.olFolderJournal }, { "{olFolderNotes}", rdoDefaultFolders.olFolderNotes },
            { "{olFolderOutbox}", rdoDefaultFolders.olFolderOutbox }, { "{olFolderSentMail}", rdoDefaultFolders.olFolderSentMail },
            { "{olFolderTasks}", rdoDefaultFolders.olFolderTasks }, { "{olFolderDeletedItems}", rdoDefaultFolders.olFolderDeletedItems },
            { "{olFolderJunk}", rdoDefaultFolders.olFolderJunk },
        };

        /// <summary>
        /// True for a store of an Exchange account; a store read from an .ost file is one.
        /// </summary>
        public static bool GetIsExchange(RDOStore store)
        {
            return store.StoreKind == TxStoreKind.skPrimaryExchangeMailbox;
        }

        /// <summary>
        /// True when the folder's store is an Exchange store.
        /// </summary>
        public static bool GetIsExchange(RDOFolder folder)
        {
            return GetIsExchange(folder.Store);
        }

        /// <summary>
        /// True when the folder has PR_ATTR_HIDDEN set.
        /// </summary>
        public static bool IsFolderHidden(RDOFolder folder)
        {
            return folder.Fields[PrAttrHidden] is bool hidden && hidden;
        }

        /// <summary>
        /// A hash over the folder's items (each one's EntryID, last modification time and read state) and
        /// <paramref name="filterHash"/>: it changes when an item is added, changed or deleted, or the filter
        /// changes, and not otherwise.
        /// </summary>
        public static string GetFolderHash(RDOFolder folder, string filterHash)
        {
            MAPITable table = folder.Items.MAPITable;
            table.Columns = HashColumns;
            table.GoToFirst();

            List<string> rows = new List<string>();
            object row;
            while ((row = table.GetRow()) != null)
            {
                List<string> cells = new List<string>();
                foreach (object cell in (Array)row)
                {
                    if (cell is byte[] bytes)
                    {
                        cells.Add(BitConverter.ToString(bytes));
                    }
                    else if (cell is DateTime date)
                    {
                        cells.Add(date.Ticks.ToString(CultureInfo.InvariantCulture));
                    }
                    else
                    {
                        cells.Add(Convert.ToString(cell, CultureInfo.InvariantCulture));
                    }
                }
                rows.Add(string.Join("|", cells));
            }

            // The table's order is not part of the contents.
            rows.Sort(StringComparer.Ordinal);
            rows.Add(filterHash ?? string.Empty);
            return FTEncryption.Sha256Hex(string.Join("\n", rows));
        }

        /// <summary>
        /// Sets the table's restriction from the filter, replacing the one it had: private items are left out
        /// when the filter says so, and with the date filter on, items whose filter date is older than the
        /// filter's months. Items without the property pass. No filter leaves the table unrestricted.
        /// </summary>
        public static void ApplyFilter(TableFilter tableFilter, RDOFolder folder, FTFilter filter)
        {
            tableFilter.Clear();
            if (filter == null)
            {
                return;
            }

            if (filter.IgnorePrivateItems)
            {
                tableFilter.Add(PrSensitivity, "<>", SensitivityPrivate, true);
            }

            if (filter.UseDateFilter)
            {
                int dateTag = filter.NamedDate != null
                    ? folder.GetIDsFromNames(filter.NamedDate.Item1, filter.NamedDate.Item2) | PtSystime
                    : filter.DateTag;
                if (dateTag != 0)
                {
                    tableFilter.Add(dateTag, ">=", filter.OldestDate, true);
                }
            }
        }

        /// <summary>
        /// The SkipFolders entries as folder filter entries of the store: paths without the top name.
        /// An entry that starts with "\" has its top name taken off; a default folder name in braces
        /// ("{olFolderInbox}\Old") becomes that folder's path in the store, and an entry whose default
        /// folder the store lacks is dropped.
        /// </summary>
        public static List<CustomUI.Folder> GetIgnoredFolders(StringCollection skipFolders, RDOStore store)
        {
            List<CustomUI.Folder> folders = new List<CustomUI.Folder>();
            if (skipFolders == null)
            {
                return folders;
            }

            foreach (string entry in skipFolders)
            {
                string path = entry ?? string.Empty;
                foreach (KeyValuePair<string, rdoDefaultFolders> token in DefaultFolderTokens)
                {
                    if (path.IndexOf(token.Key, StringComparison.OrdinalIgnoreCase) < 0)
                    {
                        continue;
                    }

                    string defaultPath;
                    try
                    {
                        defaultPath = PathWithoutTopName(((RDOFolder2)store.GetDefaultFolder(token.Value)).FolderPath);
                    }
                    catch (Exception)
                    {
                        path = null;
                        break;
                    }
                    path = path.Replace(token.Key, defaultPath);
                }

                if (path == null)
                {
                    continue;
                }
                if (path.StartsWith(@"\"))
                {
                    path = PathWithoutTopName(path);
                }
                path = path.TrimEnd('\\');
                if (path.Length > 0 && !folders.Exists(folder => folder.Value == path))
                {
                    folders.Add(new CustomUI.Folder(path, false));
                }
            }
            return folders;
        }

        /// <summary>
        /// The file path of the store; for a store without a file, an empty string when
        /// <paramref name="fileOnly"/> (what the database keeps), else the store's name (for messages).
        /// </summary>
        public static string GetStorePath(RDOStore store, bool fileOnly)
        {
            if (store is RDOPstStore pstStore)
            {
                return pstStore.PstPath;
            }
            return fileOnly ? string.Empty : store.Name;
        }

        /// <summary>
        /// The folder of the store with the EntryID, or null when it has none.
        /// </summary>
        public static RDOFolder GetFolderFromID(string entryID, RDOStore store)
        {
            try
            {
                return store.GetFolderFromID(entryID);
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// The folder of the store at the path, read below the store's IPM root without the path's top name
        /// (so the path of another store's folder finds the folder at the same place), or null when there is
        /// none. A path with only the top name gives the IPM root.
        /// </summary>
        public static RDOFolder GetFolderFromPath(RDOStore store, string path)
        {
            RDOFolder folder = store.IPMRootFolder;
            foreach (string name in PathWithoutTopName(path).Split(new[] { '\\' }, StringSplitOptions.RemoveEmptyEntries))
            {
                folder = FindSubfolder(folder, name);
                if (folder == null)
                {
                    return null;
                }
            }
            return folder;
        }

        /// <summary>
        /// Makes the folder path (read as in <see cref="GetFolderFromPath"/>) exist in
        /// <paramref name="target"/> and gives its last folder. Missing levels are created with the names of
        /// the path, the last one with <paramref name="folderType"/>, the others with the type of the folder
        /// at the same place in <paramref name="source"/> (a mail folder when it has none).
        /// </summary>
        public static RDOFolder CreateFolder(RDOStore target, RDOStore source, string folderPath, rdoDefaultFolders folderType)
        {
            string[] names = PathWithoutTopName(folderPath).Split(new[] { '\\' }, StringSplitOptions.RemoveEmptyEntries);
            RDOFolder folder = target.IPMRootFolder;
            RDOFolder sourceFolder = source?.IPMRootFolder;
            for (int i = 0; i < names.Length; i++)
            {
                sourceFolder = sourceFolder == null ? null : FindSubfolder(sourceFolder, names[i]);
                RDOFolder next = FindSubfolder(folder, names[i]);
                if (next == null)
                {
                    rdoDefaultFolders type = i == names.Length - 1 ? folderType
                        : sourceFolder != null ? GetRdoFolderTypeFromItemType(sourceFolder.DefaultMessageClass)
                        : rdoDefaultFolders.olFolderInbox;
                    next = folder.Folders.Add(names[i], type);
                }
                folder = next;
            }
            return folder;
        }

        /// <summary>
        /// The kind of default folder that holds items of the message class: calendar, contacts, tasks,
        /// journal or notes, and a mail folder (inbox) for every other class.
        /// </summary>
        public static rdoDefaultFolders GetRdoFolderTypeFromItemType(string messageClass)
        {
            if (IsMessageClass(messageClass, "IPM.Appointment"))
            {
                return rdoDefaultFolders.olFolderCalendar;
            }
            if (IsMessageClass(messageClass, "IPM.Contact"))
            {
                return rdoDefaultFolders.olFolderContacts;
            }
            if (IsMessageClass(messageClass, "IPM.Task"))
            {
                return rdoDefaultFolders.olFolderTasks;
            }
            if (IsMessageClass(messageClass, "IPM.Activity"))
            {
                return rdoDefaultFolders.olFolderJournal;
            }
            if (IsMessageClass(messageClass, "IPM.StickyNote"))
            {
                return rdoDefaultFolders.olFolderNotes;
            }
            return rdoDefaultFolders.olFolderInbox;
        }

        /// <summary>
        /// True when the message class is the base class or one derived from it ("IPM.Task.Custom").
        /// </summary>
        private static bool IsMessageClass(string messageClass, string baseClass)
        {
            return messageClass != null
                && (string.Equals(messageClass, baseClass, StringComparison.OrdinalIgnoreCase)
                    || messageClass.StartsWith(baseClass + ".", StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// The subfolder with the name (ignoring case), or null.
        /// </summary>
        private static RDOFolder FindSubfolder(RDOFolder parent, string name)
        {
            RDOFolders folders = parent.Folders;
            for (int i = 1; i <= folders.Count; i++)
            {
                RDOFolder folder = folders[i];
                if (string.Equals(folder.Name, name, StringComparison.OrdinalIgnoreCase))
                {
                    return folder;
                }
            }
            return null;
        }
    }
}
