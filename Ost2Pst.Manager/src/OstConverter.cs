/*
 * Converts the folders and items of an OST store, supplied by the OST manager, into a new PST
 * file. DoConvert starts ThreadProc on a background thread to load the folder list and count
 * items, reporting loading progress while it waits. It then reads each folder's items in batches
 * of 100, saves each item as an MSG file in a temporary folder, and imports it through a
 * Redemption session into a matching folder in the PST. The session is opened on the first item
 * that needs it and is kept in a field until Close releases it. The item counters are shared
 * fields that the properties expose.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Threading;
using Ost2Pst.Data;
using Ost2Pst.Interfaces;
using Redemption;
using Independentsoft.Pst;
using System.IO;
using JaldaRel.Helpers;
using JaldaRel.Log;
using Ost2Pst.Data.Enums;
using Ost2Pst.Data.Classes;
using System.Windows.Forms;

namespace Ost2Pst.Manager
{
    public partial class OstConverter : IOstConverter
    {
        //Variables
        private readonly IOstManager ostManager;
        /// <summary>
        /// Stays null until LogonPst creates it. It is shared by every imported item, so all items
        /// of one conversion go into the same PST.
        /// </summary>
        private RDOSession session;
        /// <summary>
        /// The folder the next message is added to. CreateFolder or ImportMsg set it before each
        /// import.
        /// </summary>
        private RDOFolder currentFolder;
        /// <summary>
        /// Maps long keys to RecoveredFolder values. The loading thread assigns it, and DoConvert
        /// polls it for a non-null value to tell when loading has finished.
        /// </summary>
        private OrderedDictionary folders;
        /// <summary>
        /// Starts as the sum of ChildrenCount over all folders. DoConvert then corrects it folder
        /// by folder to the number of items actually returned.
        /// </summary>
        private int totalItems;
        private int errorItems;
        private int processedItems;
        private int skippedItems;
        /// <summary>
        /// Message class prefixes, matched case-insensitively in ImportMsg. Items whose class
        /// starts with one of them are added to the folder's hidden items instead of its normal
        /// items.
        /// </summary>
        private static readonly String[] ItemTypes = { "IPM.Configuration.", "IPM.Microsoft.", "IPM.ExtendedRule", "IPM.RuleOrganizer", "IPM.MessageManager", "IPC.MS." };

        /// <summary>
        /// Initializes a new instance of the <see cref="OstConverter"/> class.
        /// </summary>
        /// <param name="ostManager">The OST manager.</param>
        public OstConverter(IOstManager ostManager)
        {
            this.ostManager = ostManager;
        }

        /// <summary>
        /// Gets the folders count.
        /// </summary>
        /// <value>The folders count.</value>
        public int FoldersCount
        {
            // Reads folders, which is null until the loading thread started by DoConvert has
            // assigned it.
            get { return folders.Count; }
        }

        /// <summary>
        /// Gets the processed items count.
        /// </summary>
        /// <value>The processed items count.</value>
        public int ProcessedItemsCount
        {
            get { return processedItems; }
        }

        /// <summary>
        /// Gets the skipped items count.
        /// </summary>
        /// <value>The skipped items count.</value>
        public int SkippedItemsCount
        {
            get { return skippedItems; }
        }

        /// <summary>
        /// Gets the error items count.
        /// </summary>
        /// <value>The error items count.</value>
        public int ErrorItemsCount
        {
            get { return errorItems; }
        }
        
        /// <summary>
        /// Gets the total items count.
        /// </summary>
        /// <value>The total items count.</value>
        public int TotalItemsCount
        {
            get { return totalItems; }
        }

        /// <summary>
        /// Closes the connection.
        /// </summary>
        public void Close()
        {
            // Logs off only if logged on, then releases the COM objects. Nulling the fields makes
            // the next DoConvert log on again to a new PST.
            if (session != null)
            {
                if (session.LoggedOn)
                    session.Logoff();
                if (Marshal.IsComObject(session))
                    Marshal.ReleaseComObject(session);
            }
            if (currentFolder != null && Marshal.IsComObject(currentFolder))
                Marshal.ReleaseComObject(currentFolder);
            session = null;
            currentFolder = null;
            // Forces a collection so released runtime-callable wrappers and their COM references
            // are cleaned up promptly.
            GC.Collect();
        }

        /// <summary>
        /// Converts the file.
        /// </summary>
        /// <param name="worker">The worker.</param>
        /// <param name="e">The <see cref="System.ComponentModel.DoWorkEventArgs"/> instance containing the event data.</param>
        /// <param name="destinationPath">The destination path.</param>
        /// <param name="createdFilenames">The created filenames.</param>
        /// <param name="totalFilesCount">The total number of files to be converted.</param>
        /// <param name="lastProgress">The last progress.</param>
        public void DoConvert(BackgroundWorker worker, DoWorkEventArgs e, string destinationPath, ref ArrayList createdFilenames, int totalFilesCount, ref int lastProgress, bool syncPrivateItems)
        {
            // The temporary MSG folder lives under ApplicationData, below the company, product and
            // MSG folder names. It is recreated on demand and deleted after each batch.
            string tempPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), Consts.MainCompanyName);
            tempPath = Path.Combine(tempPath, Consts.MainProductName);
            tempPath = Path.Combine(tempPath, Consts.MsgFolderName);
            // Reset so the wait loop below can detect when ThreadProc has assigned the new folder
            // list.
            folders = null;
            Thread thread = new Thread(new ParameterizedThreadStart(ThreadProc));
            thread.IsBackground = true;
            thread.Start();
            int stepCount = 0;
            // Each pass sleeps one second. While stepCount has not passed the loading share, it
            // reports one more step and then waits up to 19 further seconds, stopping early when
            // folders is set or cancellation is requested. Example: with a share of 10, at most 11
            // steps are reported, because the check uses <=.
            while (thread.IsAlive)
            {
                Thread.Sleep(1000);
                // Integer division, so with many files the per-file share can be zero, and then
                // only a single step is ever reported.
                if (stepCount <= (Consts.PrgLoadItems / totalFilesCount) && !worker.CancellationPending)
                {
                    stepCount++;

                    worker.ReportProgress(lastProgress + stepCount, new ProgressReport(ProgressStages.LoadingNotConFileItems, Path.GetFileName(this.ostManager.OstPath)));
                    for (int j = 1; j < 20; j++)
                    {
                        Thread.Sleep(1000);

                        if (folders != null || worker.CancellationPending)
                            break;
                    }
                }
                if (worker.CancellationPending)
                {
                    // On cancellation the loading thread is aborted and DoConvert returns at once,
                    // before any counters are reset.
                    if (thread.IsAlive) thread.Abort();
                    e.Cancel = true;
                    return;
                }
                // Pumps pending window messages so the UI stays responsive while this thread
                // waits.
                Application.DoEvents();
            }

            // Counters are reset only once loading is finished. totalItems was already set by
            // ThreadProc.
            errorItems = 0;
            processedItems = 0;
            skippedItems = 0;
            // Progress moves past the full loading share, however many steps were actually
            // reported.
            lastProgress = lastProgress + (Consts.PrgLoadItems / totalFilesCount);
            string logonPstPath = String.Empty;

            foreach (long folderKey in folders.Keys)
            {
                RecoveredFolder folder = (RecoveredFolder)folders[folderKey];

                int count = 0;
                // Items are fetched in windows of 100. count adds up what GetItems really returns,
                // which can differ from ChildrenCount.
                for (int i = 0; i < folder.IndependentSoftFolder.ChildrenCount; i += 100)
                {
                    IList<Independentsoft.Pst.Item> items = folder.IndependentSoftFolder.GetItems(i, i + 100);
                    count += items.Count;
                    for (int j = 0; j < items.Count; j++)
                    {
                        try
                        {
                            // Skip associated items, and private items when syncing them is disabled
                            if (Array.Exists(items[j].MessageFlags, (x => x == MessageFlag.Associated)) ||
                                (!syncPrivateItems && items[j].Sensitivity == Sensitivity.Private))
                            {
                                // Skipped items still count toward progress through skippedItems.
                                skippedItems++;
                                continue;
                            }

                            // The subject-based name is cut so the path is at most 244 characters.
                            // The separator, item Id and extension are then appended, so items
                            // with the same subject still get distinct file names.
                            string fileName = GetFileName(items[j].Subject);
                            string newPath = tempPath + "\\" + fileName;
                            if (newPath.Length > 244)
                                newPath = newPath.Substring(0, 244);
                            newPath += Consts.MsgFileNameSeparator + items[j].Id + Consts.MsgFileExtension;

                            if (!Directory.Exists(tempPath))
                                Directory.CreateDirectory(tempPath);

                            if (File.Exists(newPath))
                                File.Delete(newPath);

                            items[j].Save(newPath);

                            // Lazy logon: the PST is created only when the first item reaches this
                            // point, so a store with no importable items produces no PST.
                            if (session == null || !session.LoggedOn)
                            {
                                // GetPstPath picks a file name not yet present in the destination
                                // folder, based on the storage root's name.
                                logonPstPath = GetPstPath(destinationPath, this.ostManager.GetStorageRoot().Name);
                                LogonPst(logonPstPath, this.ostManager.GetStorageRoot().Name, ref createdFilenames);
                            }

                            // The import runs only when a logged-on session exists. Otherwise the
                            // item is saved as MSG but still counted as processed.
                            if (session != null && session.LoggedOn)
                            {
                                // An item is treated as unread unless its flags include Read.
                                bool isUnread = true;
                                foreach (var flag in items[j].MessageFlags)
                                {
                                    if (flag == MessageFlag.Read)
                                    {
                                        isUnread = false;
                                        break;
                                    }
                                }

                                // ImportMsg rethrows its exceptions, so a failed import lands in
                                // the catch below and counts as an error.
                                this.ImportMsg(newPath, GetFolderPath(folder), folder.IndependentSoftFolder.ContainerClass, items[j].MessageClass, isUnread);

                            }

                            processedItems++;
                        }
                        catch (Exception exc)
                        {
                            errorItems++;
                            FTLog.Error("DoConvert (ln:265) " + exc.Message + Environment.NewLine + "StackTrace: " + exc.StackTrace);
                        }
                        if (worker.CancellationPending)
                        {
                            e.Cancel = true;
                            break;
                        }
                        // The copy share is scaled by the fraction of items handled. Example:
                        // share 60, totalItems 200, 50 handled gives 50*60/200 = 15 added to
                        // lastProgress. Multiplying before dividing keeps integer precision.
                        worker.ReportProgress(lastProgress + ((((errorItems + processedItems + skippedItems) * (Consts.PrgCopyItems / totalFilesCount)) / totalItems)), new ProgressReport(ProgressStages.CopyingNotConItems, Path.GetFileName(logonPstPath)));
                    }

                    // The temporary folder is removed after every batch of 100, so MSG files exist
                    // on disk for only one batch at a time.
                    if (Directory.Exists(tempPath))
                    {
                        try
                        {
                            Directory.Delete(tempPath, true);
                        }
                        catch (Exception exc)
                        {
                            FTLog.Error("DoConvert (ln:265) " + exc.Message + Environment.NewLine + "StackTrace: " + exc.StackTrace);
                        }
                    }
                    GC.Collect();

                    if (e.Cancel)
                        break;
                }

                // Swaps the estimated count for the real one, so later progress is computed
                // against the actual number of items.
                totalItems -= folder.IndependentSoftFolder.ChildrenCount;
                totalItems += count;
                
                if (e.Cancel)
                    break;
            }

            // A zero total would make the division below fail, so the whole copy share is added
            // directly instead.
            if (totalItems == 0)
            {
                FTLog.Debug("No items found in OST file, skipping.");
                lastProgress = lastProgress + (Consts.PrgCopyItems / totalFilesCount);
            }
            else
                lastProgress = lastProgress + (((processedItems + errorItems + skippedItems) * (Consts.PrgCopyItems / totalFilesCount)) / totalItems);
        }

        /// <summary>
        /// Threads proc.
        /// </summary>
        /// <param name="state">The state.</param>
        private void ThreadProc(Object state)
        {
            // Runs on the background thread. folders is assigned before the total is computed, but
            // DoConvert waits for the thread to end before reading totalItems.
            folders = this.ostManager.GetConvertList();
            totalItems = 0;

            foreach (long folderKey in folders.Keys)
            {
                RecoveredFolder folder = (RecoveredFolder)folders[folderKey];
                totalItems += folder.IndependentSoftFolder.ChildrenCount;
            }
        }

        /// <summary>
        /// Gets the name of the PST path.
        /// </summary>
        /// <param name="destinationPath">The destination path.</param>
        /// <param name="name">The name.</param>
        /// <returns></returns>
        private string GetPstPath(string destinationPath, string name)
        {
            // If name plus the PST extension already exists, numeric suffixes 0, 1, 2 and so on
            // are tried until a free name is found. Example: with name and name0 taken, the result
            // is name1.
            if (File.Exists(Path.Combine(destinationPath, name + Consts.PstFileExtension)))
            {
                int i = 0;
                while (File.Exists(Path.Combine(destinationPath, name + i.ToString(CultureInfo.InvariantCulture) + Consts.PstFileExtension)))
                    i++;

                return Path.Combine(destinationPath, name + i.ToString(CultureInfo.InvariantCulture) + Consts.PstFileExtension);
            }
            else
                return Path.Combine(destinationPath, name + Consts.PstFileExtension);
        }

        /// <summary>
        /// Creates the folder.
        /// </summary>
        /// <param name="folderPath">The folder path.</param>
        /// <param name="folderType">Type of the folder.</param>
        private void CreateFolder(string folderPath, string folderType)
        {
            try
            {
                // Always starts from the IPM root and walks the backslash-separated segments,
                // adding any missing folder with the given container class. Empty segments from
                // doubled or edge backslashes are ignored.
                currentFolder = session.Stores.DefaultStore.IPMRootFolder;
                string[] elements = folderPath.Split("\\".ToCharArray());
                foreach (string element in elements)
                {
                    if (!String.IsNullOrEmpty(element))
                    {
                        if (currentFolder.Folders[element] == null)
                            currentFolder = currentFolder.Folders.Add(element, folderType);
                        else
                            currentFolder = currentFolder.Folders[element];
                    }
                }
            }
            catch (Exception exc)
            {
                // On failure the error is only logged, and currentFolder is left at the last
                // folder reached.
                FTLog.Error("CreateFolder (ln:363) " + exc.Message + Environment.NewLine + "StackTrace: " + exc.StackTrace);
            }
        }

        /// <summary>
        /// Gets the name of the file.
        /// </summary>
        /// <param name="subject">The subject.</param>
        /// <returns></returns>
        private string GetFileName(string subject)
        {
            // Null or empty subjects get a fixed placeholder name.
            if (String.IsNullOrEmpty(subject))
                return Consts.NoSubjectName;

            String toReturn = String.Empty;

            for (int j = 0; j < subject.Length; j++)
            {
                // Keeps only printable ASCII (32 to 126), so a subject made entirely of other
                // characters gives an empty string.
                if (subject[j] > 31 && subject[j] < 127)
                    toReturn += subject[j];
            }

            // Characters Windows forbids in file names become underscores. Example: "Re: a/b?"
            // becomes "Re_ a_b_".
            toReturn = toReturn.Replace(@"\", "_");
            toReturn = toReturn.Replace("/", "_");
            toReturn = toReturn.Replace(":", "_");
            toReturn = toReturn.Replace("*", "_");
            toReturn = toReturn.Replace("?", "_");
            toReturn = toReturn.Replace("\"", "_");
            toReturn = toReturn.Replace("<", "_");
            toReturn = toReturn.Replace(">", "_");
            toReturn = toReturn.Replace("|", "_");

            return toReturn;
        }

        /// <summary>
        /// Logons the PST.
        /// </summary>
        /// <param name="path">The path.</param>
        /// <param name="displayName">The display name.</param>
        /// <param name="createdFileNames">The created filenames.</param>
        private void LogonPst(string path, string displayName, ref ArrayList createdFileNames)
        {
            try
            {
                // A new session is created on every call, and the PST at path is opened or created
                // with the display name. ValidateIPMTree then makes sure the store's standard IPM
                // folder tree exists.
                session = new RDOSession();

                session.LogonPstStore(path, 2, displayName, System.Reflection.Missing.Value, System.Reflection.Missing.Value);
                ((RDOPstStore)session.Stores.DefaultStore).ValidateIPMTree();

                // The path is recorded only after logon succeeds. If the caller passed a null
                // list, a new one is created and returned through the ref parameter.
                if (createdFileNames != null)
                    createdFileNames.Add(path);
                else
                {
                    createdFileNames = new ArrayList();
                    createdFileNames.Add(path);
                }
            }
            catch (Exception exc)
            {
                FTLog.Error("LogonPst (ln:428) " + exc.Message + Environment.NewLine + "StackTrace: " + exc.StackTrace);
            }
        }

        /// <summary>
        /// Imports the MSG in PST file.
        /// </summary>
        /// <param name="msgPath">The MSG path.</param>
        /// <param name="folderPath">The folder path.</param>
        /// <param name="folderType">Type of the folder.</param>
        /// <param name="itemType">Type of the item.</param>
        /// <param name="unread">if set to <c>true</c> [unread].</param>
        private void ImportMsg(string msgPath, string folderPath, string folderType, string itemType, bool unread)
        {
            // Leading and trailing backslashes are trimmed, and a leading storage root name is
            // removed, so the path is relative to the PST's IPM root.
            folderPath = folderPath.TrimEnd("\\".ToCharArray());
            folderPath = folderPath.TrimStart('\\');

            if (folderPath.StartsWith(this.ostManager.GetStorageRoot().Name))
                folderPath = FTOutlookProvider.PathWithoutTopName(folderPath);

            RDOMail mail = null;

            try
            {
                // The OST's root folder name is mapped to the PST's root folder name.
                if (folderPath == Consts.OstRootFolderName)
                    folderPath = Consts.PstRootFolderName;

                // If the path still equals the storage root name, items go straight into the IPM
                // root instead of a created subfolder.
                if (folderPath != this.ostManager.GetStorageRoot().Name)
                    this.CreateFolder(folderPath, folderType);
                else
                    currentFolder = session.Stores.DefaultStore.IPMRootFolder;

                bool isSpecial = false;

                foreach (string prefix in ItemTypes)
                {
                    if (itemType.StartsWith(prefix, true, CultureInfo.InvariantCulture))
                    {
                        isSpecial = true;
                        break;
                    }
                }

                // Items with a special class prefix become hidden items, which keeps them out of
                // the folder's normal item list.
                if (isSpecial)
                    mail = currentFolder.HiddenItems.Add(itemType);
                else
                    mail = currentFolder.Items.Add(itemType);

                // Import fills the new item from the saved MSG file. It is marked read only when
                // the source item was read, and then saved.
                mail.Import(msgPath, System.Reflection.Missing.Value);

                if (!unread)
                    mail.MarkRead(true);

                mail.Save();
            }
            catch (Exception exc)
            {
                FTLog.Error("ImportMsg (ln:480) " + exc.Message + Environment.NewLine + "StackTrace: " + exc.StackTrace);
                // Rethrown after logging so DoConvert counts the item as an error. The finally
                // block still releases the COM item on both paths.
                throw;
            }
            finally
            {
                if (mail != null && Marshal.IsComObject(mail))
                    Marshal.ReleaseComObject(mail);
            }
        }
    }
}
