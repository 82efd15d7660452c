using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using JaldaRel.CustomUI;

namespace JaldaRel.Helpers
{
    /// <summary>
    /// Per store file folder exclusion filters, kept as a plain XML file (FolderFilters.xml) in the
    /// settings folder:
    /// &lt;FolderFilters&gt;&lt;StoreFilters StorageID="path"&gt;&lt;Folder value="Inbox\Sub" isRoot="false"/&gt;...
    /// Nothing is written until <see cref="Save"/> or <see cref="DeleteFilter"/> is called.
    /// </summary>
    public class FolderFilterManager
    {
        /// <summary>
        /// Name of the filter file in the settings folder.
        /// </summary>
        public const string FileName = "FolderFilters.xml";

        private readonly string _filePath;
        private StoresFilters _filters = new StoresFilters();

        /// <summary>
        /// Reads the filters saved in <paramref name="settingsFolder"/>; none when the file is missing.
        /// </summary>
        public FolderFilterManager(string settingsFolder)
        {
            _filePath = Path.Combine(settingsFolder ?? string.Empty, FileName);
            Refresh();
        }

        /// <summary>
        /// The filters of every store file, as last read or changed.
        /// </summary>
        public StoresFilters Filters => _filters;

        /// <summary>
        /// True when the store file has a filter that leaves out at least one folder (or its root).
        /// </summary>
        public bool IsFilterOn(string storagePath)
        {
            StoreFilters filter = _filters[storagePath];
            return filter != null && filter.Folders.Count > 0;
        }

        /// <summary>
        /// Reloads the filters from the file, dropping unsaved changes.
        /// </summary>
        public void Refresh()
        {
            StoresFilters filters = new StoresFilters();
            if (File.Exists(_filePath))
            {
                XDocument document = XDocument.Load(_filePath);
                foreach (XElement store in document.Root.Elements("StoreFilters"))
                {
                    StoreFilters filter = new StoreFilters();
                    filter.StorageID = (string)store.Attribute("StorageID");
                    foreach (XElement folder in store.Elements("Folder"))
                    {
                        filter.Folders.Add(new Folder((string)folder.Attribute("value") ?? string.Empty, (bool?)folder.Attribute("isRoot") ?? false));
                    }
                    filters.StoreFilters.Add(filter);
                }
            }
            _filters = filters;
        }

        /// <summary>
        /// Writes all filters to the file, creating the settings folder.
        /// </summary>
        public void Save()
        {
            XElement root = new XElement("FolderFilters",
                _filters.StoreFilters.Select(store => new XElement("StoreFilters",
                    new XAttribute("StorageID", store.StorageID ?? string.Empty),
                    store.Folders.Select(folder => new XElement("Folder",
                        new XAttribute("value", folder.Value ?? string.Empty),
                        new XAttribute("isRoot", folder.IsRoot))))));

            string folderPath = Path.GetDirectoryName(_filePath);
            if (!string.IsNullOrEmpty(folderPath))
            {
                Directory.CreateDirectory(folderPath);
            }
            new XDocument(root).Save(_filePath);
        }

        /// <summary>
        /// Removes the whole filter of a store file and saves at once.
        /// </summary>
        public void DeleteFilter(string storagePath)
        {
            _filters.StoreFilters.RemoveAll(store => StoresFilters.SamePath(store.StorageID, storagePath));
            Save();
        }
    }

    /// <summary>
    /// The filters of all store files, looked up by store file path.
    /// </summary>
    public class StoresFilters
    {
        /// <summary>
        /// One entry per store file.
        /// </summary>
        public List<StoreFilters> StoreFilters { get; } = new List<StoreFilters>();

        /// <summary>
        /// The filter of a store file, or null when it has none.
        /// </summary>
        public StoreFilters this[string storagePath] => StoreFilters.FirstOrDefault(store => SamePath(store.StorageID, storagePath));

        /// <summary>
        /// True when the store file has a filter entry.
        /// </summary>
        public bool Contains(string storagePath) => this[storagePath] != null;

        /// <summary>
        /// Store file paths are compared as Windows does, ignoring case.
        /// </summary>
        internal static bool SamePath(string left, string right) => string.Equals(left, right, StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>
    /// The folders left out of one store file: paths without the top (store) name, e.g. "Inbox\Sub",
    /// and an optional root entry (empty path) that leaves out the root folder's own items.
    /// </summary>
    public class StoreFilters
    {
        /// <summary>
        /// Full path of the store file.
        /// </summary>
        public string StorageID { get; set; }

        /// <summary>
        /// The folders left out.
        /// </summary>
        public List<Folder> Folders { get; } = new List<Folder>();

        /// <summary>
        /// True when the folder path (not the root entry) is left out.
        /// </summary>
        public bool Contains(string folderPath) => Folders.Exists(folder => !folder.IsRoot && folder.Value == folderPath);

        /// <summary>
        /// True when the root folder is left out.
        /// </summary>
        public bool ContainsRoot() => Folders.Exists(folder => folder.IsRoot);

        /// <summary>
        /// Leaves out a folder, or the root with isRoot.
        /// </summary>
        public void Add(string folderPath, bool isRoot) => Folders.Add(new Folder(folderPath, isRoot));

        /// <summary>
        /// Takes a folder back in.
        /// </summary>
        public void Remove(string folderPath) => Folders.RemoveAll(folder => !folder.IsRoot && folder.Value == folderPath);

        /// <summary>
        /// Takes the root folder back in.
        /// </summary>
        public void RemoveRoot() => Folders.RemoveAll(folder => folder.IsRoot);
    }
}
