/*
 * Opens one OST or PST mail storage file at a time, turns its folders into an id-keyed table of
 * RecoveredFolder objects with parent links and backslash paths, and picks out the folders that
 * should be converted. LoadStorage works out the storage type from the extension and releases any
 * earlier file. It then opens a PstFile, either on the caller's thread or on a background thread
 * that it polls while reporting progress, and last builds the ignored-folder list. After that,
 * GetFolderList lazily walks every folder under the mailbox root (PST) or under the found subtree
 * root (OST), GetItemsList reads the items of one of those folders, and GetConvertList drops
 * hidden, ignored and filtered folders. The open file and the cached folder and item lists are
 * shared state that CloseStorage releases; every failed load and Dispose call it.
 */
namespace Ost2Pst.Manager
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Collections.Specialized;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.IO;
    using System.Threading;
    using System.Windows.Forms;

    using Independentsoft.Pst;

    using JaldaRel.Helpers;
    using JaldaRel.Log;

    using Data;
    using Data.Classes;
    using Data.Enums;

    using Interfaces;

    /// <summary>
    /// OST Manager object
    /// </summary>
    public class OstManager : IOstManager, IDisposable
    {
        #region ===================== Variables ========================
        /// <summary>
        /// Component is disposed.
        /// </summary>
        private bool disposed;

        /// <summary>
        /// OST converter
        /// </summary>
        private readonly IOstConverter ostConverter;
        
        /// <summary>
        /// Manager for filter folder
        /// </summary>
        private readonly FolderFilterManager filterManager;

        /// <summary>
        /// Type of storage
        /// </summary>
        private StorageType storageType;

        /// <summary>
        /// OST/PST file
        /// </summary>
        private PstFile storageFile;

        /// <summary>
        /// List of root folders
        /// </summary>
        private IDictionary<long, RecoveredFolder> folderList;

        /// <summary>
        /// List of folders from OST/PST
        /// </summary>
        private IList<Folder> foldersFromStorage;

        /// <summary>
        /// List of items from Folder
        /// </summary>
        private IList<Item> itemsFromStorage;

        /// <summary>
        /// Error appears when loading storage
        /// </summary>
        private bool errorLoading;

        /// <summary>
        /// Ost corrupted when loading storage
        /// </summary>
        private bool corruptOst;
        
        /// <summary>
        /// Ost locked when loading storage
        /// </summary>
        private bool lockedOst;

        /// <summary>
        /// List of ignored folders list
        /// </summary>
        private List<string> ignoredFolders;
        #endregion

        #region ===================== Publics =========================
        /// <summary>
        /// Initial OST Manager object
        /// </summary>
        public OstManager(FolderFilterManager filterManager)
        {
            // The same filter manager is handed to the folder selection form in DisplayFolders,
            // and both that method and GetConvertList refresh it before reading it.
            this.filterManager = filterManager;
            // The converter is built with a reference to this manager, so it sees the storage this
            // instance currently holds.
            this.ostConverter = new OstConverter(this);
        }

        /// <summary>
        /// get OST converter
        /// </summary>
        public IOstConverter OstConverter
        {
            get
            {
                return this.ostConverter;
            }
        }

        /// <summary>
        /// Get OST Path
        /// </summary>
        public string OstPath
        {
            // Set only once a load gets past the file checks and the opening step, and used as the
            // key into filterManager.Filters in GetConvertList.
            get;
            private set;
        }
        
        /// <summary>
        /// Get Name of OST/PST
        /// </summary>
        public string Name
        {
            // The file name without its extension, from GetNameByPath; it becomes the root
            // folder's name and therefore the first segment of every folder Path.
            get;
            private set;
        }

        /// <summary>
        /// Error appears when loading storage
        /// </summary>
        public bool ErrorLoading
        {
            get
            {
                // Reset at the start of every LoadStorage and set when loading fails for a reason
                // that is not classed as corrupt or locked.
                return this.errorLoading;
            }
        }

        /// <summary>
        /// Ost corrupted
        /// </summary>
        public bool CorruptOst
        {
            get
            {
                // Set when opening or loading throws EndOfStreamException.
                return this.corruptOst;
            }
        }

        /// <summary>
        /// Ost locked
        /// </summary>
        public bool LockedOst
        {
            get
            {
                // Set when opening the file throws IOException.
                return this.lockedOst;
            }
        }
        
        /// <summary>
        /// mailbox root folder
        /// </summary>
        public Folder MainRootFolder
        {
            get
            {
                // An OST exposes the file's raw Root here, unlike GetStorageRoot, which searches
                // below it for the mailbox subtree; a PST uses MailboxRoot. A file must be open.
                if (this.storageType == StorageType.Ost)
                {
                    return this.storageFile.Root;
                }
                else
                {
                    return this.storageFile.MailboxRoot;
                }
            }
        }

        #region ===================== Dispose() ========================
        /// <summary>
        ///     Disposes the resources.
        /// </summary>
        public void Dispose()
        {
            // Dispose(true) releases the storage through CloseStorage; later calls do nothing
            // more.
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
        
        /// <summary>
        /// Load OST data with progress report
        /// </summary>
        /// <param name="worker">using for report progress</param>
        /// <param name="filePath">OST file path</param>
        /// <param name="totalFilesCount">total process OSTs</param>
        /// <param name="lastProgress">last progress for calculate progress</param>
        /// <param name="ignoredFoldersCollection">ignored folder collections</param>
        public void LoadStorage(BackgroundWorker worker, DoWorkEventArgs e, string filePath, int totalFilesCount, ref int lastProgress, StringCollection ignoredFoldersCollection)
        {
            // The three flags are cleared first because the polling loop below stops as soon as
            // any of them is set, so values left from a previous load would end it at once.
            try
            {
                this.errorLoading = false;
                this.corruptOst = false;
                this.lockedOst = false;

                // Check Ost is supprted
                if (string.IsNullOrEmpty(filePath))
                {
                    throw new Exception("File path is not supported");
                }

                if (!File.Exists(filePath))
                {
                    throw new Exception("File does not exist");
                }

                // The extension is lower-cased before it is compared with the constants; a missing
                // or unknown extension throws, and the general catch below turns that into
                // errorLoading.
                string extention = Path.GetExtension(filePath);
                if (!string.IsNullOrEmpty(extention) && extention.ToLower() == Consts.PstFileExtension)
                {
                    this.storageType = StorageType.Pst;
                }
                else if (!string.IsNullOrEmpty(extention) && extention.ToLower() == Consts.OstFileExtension)
                {
                    this.storageType = StorageType.Ost;
                }
                else
                {
                    throw new Exception("File type is not supported");
                }
                // Name is set before opening, so it already names this file even if the open
                // fails.
                this.Name = this.GetNameByPath(filePath);

                // Out of memory
                if (this.storageFile != null)
                {
                    // The previous file is disposed before the next one is opened, so only one
                    // storage is held at a time.
                    this.storageFile.Dispose();
                    this.storageFile = null;
                }

                // Init new storage object in a new thread
                Thread thread = new Thread(this.ThreadProc) { IsBackground = true };
                // ThreadProc either assigns storageFile or sets exactly one of the three flags;
                // this thread only polls those fields and never joins the loader thread. The
                // loader is a background thread, so it does not keep the process alive.
                thread.Start(filePath);
                
                // counter is the number of progress steps reported for this file. Steps stop once
                // it passes this file's share, Consts.PrgLoadFile / totalFilesCount (integer
                // division). A totalFilesCount of zero makes that division throw, and the general
                // catch handles it.
                int counter = 0;
                while (this.storageFile == null && !this.errorLoading && !this.corruptOst && !this.lockedOst)
                {
                    // Each pass waits one second. While steps remain, the inner loop below waits
                    // up to 19 more seconds, so each progress step covers about 20 seconds of
                    // loading. Once the share is used up, the loop just waits in one-second passes
                    // with no reports.
                    Thread.Sleep(1000);

                    if (counter <= Consts.PrgLoadFile / totalFilesCount && !worker.CancellationPending)
                    {
                        counter++;

                        // Report progress
                        worker.ReportProgress(lastProgress + counter, new ProgressReport(ProgressStages.LoadingNotConFile, System.IO.Path.GetFileName(filePath)));

                        // Sleep while thread is working
                        for (int i = 1; i < 20; i++)
                        {
                            Thread.Sleep(1000);
                            // The inner wait stops early when the file is open, a failure flag is
                            // set, or cancellation is requested, so the outer loop can react
                            // within about a second.
                            if (this.storageFile != null || this.errorLoading || this.corruptOst || this.lockedOst || worker.CancellationPending)
                            {
                                break;
                            }
                        }
                    }

                    // Cancel
                    if (worker.CancellationPending)
                    {
                        // Kill thread
                        if (thread.IsAlive)
                        {
                            // On cancellation the loader thread is aborted if it is still running,
                            // and e.Cancel tells the BackgroundWorker the work was cancelled.
                            // Returning here skips the progress update and the ignored-folder
                            // list.
                            thread.Abort();
                        }

                        e.Cancel = true;
                        return;
                    }

                    // Pumps pending window messages while the caller's thread is busy waiting.
                    Application.DoEvents();
                }

                // lastProgress moves on by the whole share no matter how many steps were reported,
                // so the next file's progress starts where this one's share ends. This also
                // happens when the loop ended because the loader set a failure flag; callers see
                // that failure only through the flags.
                lastProgress = lastProgress + (Consts.PrgLoadFile / totalFilesCount);

                // Get ignored subfolders
                this.OstPath = filePath;
                // A null collection makes the foreach in GetIgnoredFolders throw, and the general
                // catch below handles it.
                this.GetIgnoredFolders(ignoredFoldersCollection);
            }
            catch (EndOfStreamException eosEx)
            {
                // This catch only sees exceptions thrown on the calling thread; the loader
                // thread's failures are handled in ThreadProc.
                this.corruptOst = true;
                FTLog.Error(string.Format(Consts.ErrorCorruptFile, Environment.NewLine, filePath, eosEx.Message, eosEx.StackTrace));
                this.CloseStorage();
            }
            catch (Exception ex)
            {
                // Unlike the other overload and ThreadProc, an IOException thrown on this thread
                // lands here and is counted as a general error, not as a locked file.
                this.errorLoading = true;
                this.CloseStorage();
                FTLog.Error("LoadStorage (ln:235) " + ex.Message + Environment.NewLine + "StackTrace: " + ex.StackTrace);
            }

            // Runs after every load attempt, whether it succeeded, failed or fell through the
            // catches.
            GC.Collect();
        }

        /// <summary>
        /// Load OST data
        /// </summary>
        /// <param name="filePath">OST file path</param>
        /// <param name="ignoredFoldersCollection">ignored folder collections</param>
        public void LoadStorage(string filePath, StringCollection ignoredFoldersCollection)
        {
            // Same checks and state handling as the progress overload, but the file is opened on
            // the caller's thread, which blocks until the open finishes.
            try
            {
                this.errorLoading = false;
                this.corruptOst = false;
                this.lockedOst = false;
                
                // Check Ost is supprted
                if (string.IsNullOrEmpty(filePath))
                {
                    throw new Exception("File path is not supported");
                }

                if (!File.Exists(filePath))
                {
                    throw new Exception("File does not exist");
                }
                
                string extention = Path.GetExtension(filePath);
                if (!string.IsNullOrEmpty(extention) && extention.ToLower() == Consts.PstFileExtension)
                {
                    this.storageType = StorageType.Pst;
                }
                else if (!string.IsNullOrEmpty(extention) && extention.ToLower() == Consts.OstFileExtension)
                {
                    this.storageType = StorageType.Ost;
                }
                else
                {
                    throw new Exception("File type is not supported");
                }
                this.Name = this.GetNameByPath(filePath);
                
                // Out of memory
                if (this.storageFile != null)
                {
                    this.storageFile.Dispose();
                    // Only after the old file is released is the new PstFile created, and a
                    // failure during that open is classified by the catches below.
                    this.storageFile = null;
                }

                // Init new storage object
                this.storageFile = new PstFile(filePath);

                // Get ignored subfolders
                this.OstPath = filePath;
                this.GetIgnoredFolders(ignoredFoldersCollection);
            }
            catch (EndOfStreamException eosEx)
            {
                this.corruptOst = true;
                FTLog.Error(string.Format(Consts.ErrorCorruptFile, Environment.NewLine, filePath, eosEx.Message, eosEx.StackTrace));
                this.CloseStorage();
            }
            catch (IOException ioEx)
            {
                // An IOException while opening is taken to mean the file is locked.
                this.lockedOst = true;
                FTLog.Error(string.Format(Consts.ErrorLockedFile, Environment.NewLine, filePath, ioEx.Message, ioEx.StackTrace));
                this.CloseStorage();
            }
            catch (Exception ex)
            {
                this.errorLoading = true;
                FTLog.Error("LoadStorage (ln:286) " + ex.Message + Environment.NewLine + "StackTrace: " + ex.StackTrace);
                this.CloseStorage();
            }

            // Runs after every attempt, success or failure.
            GC.Collect();
        }

        /// <summary>
        /// Check folder path if it is ignored
        /// </summary>
        /// <param name="folderPath">folder path</param>
        public bool FolderIsIgnored(string folderPath)
        {
            // Drops everything up to the first backslash, which is the storage name that
            // LoadFolderListFromStorage puts at the front of every path. For example,
            // "Mail\Inbox\Sub" becomes "Inbox\Sub". A path without a backslash is compared as it
            // is.
            if (folderPath.IndexOf('\\') >= 0)
            {
                folderPath = folderPath.Substring(folderPath.IndexOf('\\') + 1);
            }
            // An exact, case-sensitive match against the list built by GetIgnoredFolders, so a
            // successful LoadStorage must come first.
            return this.ignoredFolders.Contains(folderPath);
        }

        /// <summary>
        /// Display folder list in DataGridView
        /// </summary>
        /// <param name="filePath">OST path</param>
        /// <param name="ignoredFoldersCollection">ignored folders collections</param>
        public DialogResult DisplayFolders(string filePath, StringCollection ignoredFoldersCollection)
        {
            // An empty or null path returns Cancel without showing any form.
            if (!string.IsNullOrEmpty(filePath))
            {
                // Filters are reloaded so the form starts from their current state.
                this.filterManager.Refresh();

                // Display folder list
                FolderList.FormFolderSelection selectionForm = new FolderList.FormFolderSelection(this.filterManager, this);
                selectionForm.Initialize(filePath, ignoredFoldersCollection);
                DialogResult dr = selectionForm.ShowDialog();

                // The form is disposed as soon as the modal dialog closes, and only its result is
                // passed back.
                selectionForm.Dispose();

                return dr;
            }
            else
            {
                return DialogResult.Cancel;
            }
        }
        
        /// <summary>
        /// Get OST/PST checked folderlist
        /// </summary>
        public OrderedDictionary GetConvertList()
        {
            // OrderedDictionary keeps the order in which folderList enumerates the folders and is
            // keyed by folder id; the ids are unique because folderList is itself keyed by id.
            OrderedDictionary result = new OrderedDictionary();
            // May load the folder list from the file if it is not cached yet.
            IDictionary<long, RecoveredFolder> folderList = this.GetFolderList();

            this.filterManager.Refresh();
            foreach (RecoveredFolder folder in folderList.Values)
            {
                if (!folder.Hidden && !this.FolderIsIgnored(folder.Path))
                {
                    // Filters are kept per storage path. When this file has an entry, a folder is
                    // kept only if its path without the top name is not in that entry. With no
                    // entry at all, every visible, non-ignored folder is kept.
                    if (this.filterManager.Filters.Contains(this.OstPath))
                    {
                        if (!this.filterManager.Filters[this.OstPath].Contains(FTOutlookProvider.PathWithoutTopName(folder.Path)))
                        {
                            result.Add(folder.Id, folder);
                        }
                    }
                    else
                    {
                        result.Add(folder.Id, folder);
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Get OST/PST root folder
        /// </summary>
        public RecoveredFolder GetStorageRoot()
        {
            // Returns null when no storage is open.
            if (this.storageFile == null)
            {
                return null;
            }

            RecoveredFolder rootFolder = new RecoveredFolder();
            // A PST's root is the file's MailboxRoot. An OST's root is the subtree folder found by
            // GetStorageRootForExchange, and the result is null if that search finds nothing.
            if (this.storageType == StorageType.Pst)
            {
                rootFolder.Id = this.storageFile.MailboxRoot.Id;
                // The root takes the storage name and ParentId 0, and its Path is just the name,
                // so every child path built from it starts with that name.
                rootFolder.Name = this.Name;
                rootFolder.ParentId = 0;
                rootFolder.IndependentSoftFolder = this.storageFile.MailboxRoot;
                rootFolder.Path = this.Name;
                rootFolder.Parent = null;
            }
            else
            {
                Folder realRootFolder = this.GetStorageRootForExchange();
                if (realRootFolder == null)
                {
                    return null;
                }
                rootFolder.Id = realRootFolder.Id;
                rootFolder.Name = this.Name;
                rootFolder.ParentId = 0;
                rootFolder.IndependentSoftFolder = realRootFolder;
                rootFolder.Path = this.Name;
                rootFolder.Parent = null;
            }

            return rootFolder;
        }

        /// <summary>
        /// Get OST/PST folder list.
        /// </summary>
        public IDictionary<long, RecoveredFolder> GetFolderList()
        {
            return this.GetFolderList(false);
        }

        /// <summary>
        /// Get OST/PST folder list.
        /// </summary>
        /// <param name="updateList">update folder list</param>
        public IDictionary<long, RecoveredFolder> GetFolderList(bool updateList)
        {
            // The cached list is reused unless a reload is asked for or the cache is null or
            // empty, so a storage with no folders is read again on every call.
            if (updateList || this.folderList == null || this.folderList.Count == 0)
            {
                this.LoadFolderListFromStorage();
            }

            return this.folderList;
        }

        /// <summary>
        /// Get item list from folder id.
        /// </summary>
        /// <param name="folderId">folder id</param>
        public IDictionary<long, RecoveredItem> GetItemsList(long folderId)
        {
            // Items are looked up only among the folders cached by LoadFolderListFromStorage, so
            // GetFolderList must have run against the open file; otherwise the result is null.
            if (this.foldersFromStorage == null || this.foldersFromStorage.Count == 0)
            {
                return null;
            }

            IDictionary<long, RecoveredItem> itemList = new Dictionary<long, RecoveredItem>();

            // Release memory
            if (this.itemsFromStorage != null)
            {
                // Only one folder's items are held at a time; the previous folder's list is
                // dropped before the next is read.
                this.itemsFromStorage.Clear();
                this.itemsFromStorage = null;
            }

            // Get items
            foreach (Folder subFolder in this.foldersFromStorage)
            {
                // A linear search over every cached folder for the first one whose id matches.
                if (subFolder.Id == folderId)
                {
                    this.itemsFromStorage = subFolder.GetItems();
                    break;
                }
            }

            // Get items is ok
            if (this.itemsFromStorage == null)
            {
                // Null means no cached folder had that id.
                return null;
            }

            // Load folderitems
            RecoveredItem item;
            foreach (Item storageItem in this.itemsFromStorage)
            {
                item = new RecoveredItem();
                item.Id = storageItem.Id;
                item.From = storageItem.SenderName;
                item.Subject = storageItem.Subject;
                item.Received = storageItem.MessageDeliveryTime;
                item.Size = storageItem.Size;
                // True only when the attachment collection exists and is not empty.
                item.HasAttachement = (storageItem.Attachments != null && storageItem.Attachments.Count > 0);

                // Dictionary.Add throws if two items share an id.
                itemList.Add(item.Id, item);
            }

            return itemList;
        }

        /// <summary>
        /// Close current storage, clean memory
        /// </summary>
        public void CloseStorage()
        {
            // Release memory
            if (this.storageFile != null)
            {
                // Disposes the file and drops every cached list, so the next GetFolderList reads
                // from the file again. The flags, Name, OstPath and ignored folders are left as
                // they are.
                this.storageFile.Dispose();
                this.storageFile = null;
            }

            if (this.folderList != null)
            {
                this.folderList.Clear();
                this.folderList = null;
            }

            if (this.foldersFromStorage != null)
            {
                this.foldersFromStorage.Clear();
                this.foldersFromStorage = null;
            }

            if (this.itemsFromStorage != null)
            {
                this.itemsFromStorage.Clear();
                this.itemsFromStorage = null;
            }
        }
        #endregion
        
        #region ================= Private functions ===================
        /// <summary>
        /// Dispose the resources.
        /// </summary>
        /// <param name="disposing">is called from Dispose() method.</param>
        private void Dispose(bool disposing)
        {
            // CloseStorage runs only on the first call; the disposing argument does not change
            // what happens.
            if (!this.disposed)
            {
                this.CloseStorage();
            }
            this.disposed = true;
        }

        /// <summary>
        /// Init OST from new thread
        /// </summary>
        /// <param name="filePath">OST file path</param>
        private void ThreadProc(object filePath)
        {
            try
            {
                // Runs on the loader thread; assigning storageFile is what ends the polling loop
                // in LoadStorage.
                this.storageFile = new PstFile((string) filePath);
            }
            catch (EndOfStreamException eosEx)
            {
                // Each catch sets exactly one flag, which the polling loop reads as the signal to
                // stop waiting.
                this.corruptOst = true;
                FTLog.Error(string.Format(Consts.ErrorCorruptFile, Environment.NewLine, filePath, eosEx.Message, eosEx.StackTrace));
                this.CloseStorage();
            }
            catch (IOException ioEx)
            {
                this.lockedOst = true;
                FTLog.Error(string.Format(Consts.ErrorLockedFile, Environment.NewLine, filePath, ioEx.Message, ioEx.StackTrace));
                this.CloseStorage();
            }
            catch (Exception ex)
            {
                this.errorLoading = true;
                FTLog.Error("ThreadProc (ln:577) " + ex.Message + Environment.NewLine + "StackTrace: " + ex.StackTrace);
                this.CloseStorage();
            }
        }

        /// <summary>
        /// some special folder doesn't supported. It hard to transfer to OL object
        /// </summary>
        /// <param name="path">path of folder</param>
        private bool FolderSupported(string path)
        {
            // Returns false when the path contains any of the eleven braced placeholder tokens;
            // such entries are never added to the ignored list, so these special folders cannot be
            // ignored this way.
            if (path.Contains(@"{olFolderCalendar}")
                || path.Contains(@"{olFolderContacts}")
                || path.Contains(@"{olFolderDrafts}")
                || path.Contains(@"{olFolderInbox}")
                || path.Contains(@"{olFolderJournal}")
                || path.Contains(@"{olFolderNotes}")
                || path.Contains(@"{olFolderOutbox}")
                || path.Contains(@"{olFolderSentMail}")
                || path.Contains(@"{olFolderTasks}")
                || path.Contains(@"{olFolderDeletedItems}")
                || path.Contains(@"{olFolderJunk}"))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Get list of ignored subfolders
        /// </summary>
        private void GetIgnoredFolders(StringCollection ignoredFoldersCollection)
        {
            // Built anew for each file loaded, from the collection it is loaded with.
            this.ignoredFolders = new List<string>();
            string pathBuilder;
            // The collection must not be null, or the foreach throws.
            foreach (string item in ignoredFoldersCollection)
            {
                pathBuilder = item;

                // Some special Folders doesn't support. Remove it from ignoredlist
                if (FolderSupported(pathBuilder))
                {
                    // remove OST name: "\Name\Inbox" gives "Inbox", as FolderIsIgnored compares
                    if (pathBuilder.StartsWith('\\'.ToString(System.Globalization.CultureInfo.InvariantCulture)))
                    {
                        // The cut happens after the second backslash. If there is no second
                        // backslash, IndexOf returns -1, Substring(0) keeps the whole entry, and
                        // its leading backslash stays, so it never matches a path that
                        // FolderIsIgnored has trimmed.
                        pathBuilder = pathBuilder.Substring(item.IndexOf('\\', 1) + 1);
                    }
                    // Duplicates are skipped, so each path is stored once.
                    if (!this.ignoredFolders.Contains(pathBuilder))
                    {
                        this.ignoredFolders.Add(pathBuilder);
                    }
                }
            }
        }

        /// <summary>
        /// Load List<RecoveredFolder> from OST file
        /// </summary>
        private void LoadFolderListFromStorage()
        {
            // Release memory
            if (this.folderList == null)
            {
                // The dictionary is reused when it already exists, so any reference handed out
                // earlier by GetFolderList sees the new contents.
                this.folderList = new Dictionary<long, RecoveredFolder>();
            }
            else
            {
                this.folderList.Clear();
            }

            if (this.foldersFromStorage != null)
            {
                // The cached Folder list is replaced by a fresh read of the file.
                this.foldersFromStorage.Clear();
                this.foldersFromStorage = null;
            }

            // Get all folder list
            this.foldersFromStorage = this.GetAllFolders();

            // Analyze folders information
            Hashtable folderTable = new Hashtable();
            // Parents are found only among folders already processed, so a parent must come before
            // its children in the list GetAllFolders returns.
            for (int i = 0; i < this.foldersFromStorage.Count; i++)
            {
                RecoveredFolder newRecover = new RecoveredFolder();
                newRecover.Id = this.foldersFromStorage[i].Id;
                newRecover.Name = this.foldersFromStorage[i].DisplayName;
                newRecover.ParentId = this.foldersFromStorage[i].ParentId;
                // The icon comes from the folder's container class, or failing that from its id.
                newRecover.DisplayIcon = this.GetIconIndex(newRecover.Id, this.foldersFromStorage[i].ContainerClass);
                newRecover.IndependentSoftFolder = this.foldersFromStorage[i];

                // Try to find parent folder
                if (folderTable.ContainsKey(newRecover.ParentId))
                {
                    // The parent's RecoveredFolder, already built earlier in this loop, is reused.
                    newRecover.Parent = (RecoveredFolder)folderTable[newRecover.ParentId];
                }
                else
                {
                    // if not find, use ost/pst name
                    newRecover.Parent = this.GetStorageRoot();
                }

                // The hidden flag is read only when the folder carries the PR_ATTR_HIDDEN
                // property; otherwise Hidden keeps its default value.
                if (this.foldersFromStorage[i].Table.Entries[MapiPropertyTag.PR_ATTR_HIDDEN] != null)
                {
                    newRecover.Hidden = this.foldersFromStorage[i].Table.Entries[MapiPropertyTag.PR_ATTR_HIDDEN].GetBooleanValue();
                }

                // Example: with Name "Mail", a top folder "Inbox" whose parent falls back to the
                // root gets "Mail\Inbox", and its child "Sub" gets "Mail\Inbox\Sub".
                newRecover.Path = newRecover.Parent.Path + @"\" + newRecover.Name;

                // Add To HashTable
                folderTable.Add(newRecover.Id, newRecover);
                // Both Hashtable.Add and Dictionary.Add throw if two folders share an id.
                this.folderList.Add(newRecover.Id, newRecover);
            }
        }

        /// <summary>
        /// Return folder index by known folder Id or container class
        /// </summary>
        /// <param name="folderId">folder id</param>
        /// <param name="containerClass">container class</param>
        private FolderIcon GetIconIndex(long folderId, string containerClass)
        {
            // The container class is checked first, so a matching class wins over any of the fixed
            // ids below.
            if (!string.IsNullOrEmpty(containerClass))
            {
                if (containerClass == ItemType.ToString(ItemTypeEnum.Appointment))
                {
                    return FolderIcon.Calendar;
                }
                else if (containerClass == ItemType.ToString(ItemTypeEnum.Contact))
                {
                    return FolderIcon.Contacts;
                }
                else if (containerClass == ItemType.ToString(ItemTypeEnum.Meeting))
                {
                    return FolderIcon.Calendar;
                }
                else if (containerClass == ItemType.ToString(ItemTypeEnum.Note))
                {
                    return FolderIcon.Notes;
                }
                else if (containerClass == ItemType.ToString(ItemTypeEnum.Report))
                {
                    return FolderIcon.Report;
                }
                else if (containerClass == ItemType.ToString(ItemTypeEnum.Task))
                {
                    return FolderIcon.Tasks;
                }
            }

            // Outlook known folder
            if (this.storageType == StorageType.Pst)
            {
                // Fixed folder ids are compared separately for each storage type; a folder that
                // matches neither a class nor an id gets the default icon.
                if (folderId == 32802)
                {
                    return FolderIcon.Outbox;
                }
                else if (folderId == 32930)
                {
                    return FolderIcon.DeletedItems;
                }
                else if (folderId == 32866)
                {
                    return FolderIcon.Drafts;
                }
                else if (folderId == 32962)
                {
                    return FolderIcon.JunkEmail;
                }
                else if (folderId == 33506)
                {
                    return FolderIcon.RSSFeed;
                }
                else if (folderId == 33474)
                {
                    return FolderIcon.Tasks;
                }
                else if (folderId == 33442)
                {
                    return FolderIcon.Calendar;
                }
            }

            // Exchange folder
            if (this.storageType == StorageType.Ost)
            {
                if (folderId == 8578)
                {
                    return FolderIcon.Outbox;
                }
                else if (folderId == 8610)
                {
                    return FolderIcon.DeletedItems;
                }
                else if (folderId == 8546)
                {
                    return FolderIcon.Drafts;
                }
                else if (folderId == 8642)
                {
                    return FolderIcon.JunkEmail;
                }
                else if (folderId == 37730)
                {
                    return FolderIcon.RSSFeed;
                }
                else if (folderId == 37794)
                {
                    return FolderIcon.Tasks;
                }
                else if (folderId == 32898)
                {
                    return FolderIcon.Calendar;
                }
            }

            // default icon
            return FolderIcon.Folder;
        }

        /// <summary>
        /// Get all folders
        /// </summary>
        private IList<Folder> GetAllFolders()
        {
            if (this.storageType == StorageType.Pst)
            {
                // true asks for every descendant folder, not only the direct children.
                return this.storageFile.MailboxRoot.GetFolders(true);
            }
            else if (this.storageType == StorageType.Ost)
            {
                Folder realRootFolder = this.GetStorageRootForExchange();
                if (realRootFolder != null)
                {
                    // Memory is collected before the OST's full tree is read.
                    GC.Collect();
                    return realRootFolder.GetFolders(true);
                }
            }

            // Also reached for an OST when no subtree root is found, which makes
            // LoadFolderListFromStorage throw.
            throw new Exception("GetAllFolders / File type is not supported.");
        }

        /// <summary>
        /// Return Exchange storage root folder
        /// </summary>
        private Folder GetStorageRootForExchange()
        {
            return this.GetStorageRootForExchange(null);
        }

        /// <summary>
        /// Return Exchange storage root folder
        /// </summary>
        /// <param name="currentFolder">current folder</param>
        private Folder GetStorageRootForExchange(Folder currentFolder)
        {
            // Returns null when no file is open, and for a PST once the start folder is set,
            // because only the OST branch searches.
            if (this.storageFile == null)
            {
                return null;
            }

            if (currentFolder == null)
            {
                currentFolder = this.storageFile.Root;
            }

            if (this.storageType == StorageType.Ost)
            {
                // Find IPM_SUBTREE folder
                foreach (Folder subFolder in currentFolder.GetFolders())
                {
                    // Only a folder named Consts.OstRootFolderName that has at least one child
                    // counts, so an empty folder with that name is passed over.
                    if (subFolder.DisplayName == Consts.OstRootFolderName && subFolder.ChildrenCount > 0)
                    {
                        return subFolder;
                    }
                }

                // IPM_Subtree folrder not found, look through all folders
                foreach (Folder subFolder in currentFolder.GetFolders())
                {
                    // A depth-first search: each child's subtree is searched in order and the
                    // first match found is returned, so the result is the shallowest match along
                    // the first branch that has one.
                    Folder result = this.GetStorageRootForExchange(subFolder);
                    if (result != null)
                    {
                        return result;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Get OST/PST name based on file path
        /// </summary>
        /// <param name="filePath">OST file path</param>
        private string GetNameByPath(string filePath)
        {
            // Example: "C:\data\Mail.ost" gives extension ".ost" and full name "Mail.ost", so the
            // result is "Mail".
            string extensionName = Path.GetExtension(filePath);
            string fullName = Path.GetFileName(filePath);
            if (string.IsNullOrEmpty(extensionName) || string.IsNullOrEmpty(fullName))
            {
                // Null when there is no extension or no file name; LoadStorage has already
                // rejected a missing extension before calling this.
                return null;
            }

            return fullName.Substring(0, fullName.Length - extensionName.Length);
        }
        #endregion
    }
}
