/*
 * Shows a modal tree of the folders in one storage file, lets the user tick the folders to keep,
 * and writes the unticked ones as folder filters. Initialize starts a BackgroundWorker whose
 * DoWork loads the storage through IOstManager and builds the tree below a root node that is not
 * yet in the view. Each node addition is marshaled onto the UI thread. RunWorkerCompleted then
 * sorts siblings by folder id and enables OK, or logs the error and closes with Cancel. Loaded
 * filters decide each node's first tick, and a user click ticks or unticks a whole subtree. On OK,
 * FillIgnoredFolders walks the tree with "\" paths, adds or removes the file's filter entries and
 * saves them, or deletes the file's entry when nothing is ticked.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;
using Ost2Pst.Data;
using Ost2Pst.Data.Classes;
using Ost2Pst.Interfaces;
using JaldaRel.CustomUI;
using JaldaRel.Helpers;
using JaldaRel.Log;
using JaldaRel.Texts;

namespace Ost2Pst.Manager.FolderList
{
    public class FormFolderSelection : Form
    {
        /// <summary>
        /// Signature used to re-send AddFolderNode through Control.Invoke when it is called from
        /// the worker thread.
        /// </summary>
        public delegate void AddFolderNodeDelegate(RecoveredFolder folder, TreeNode node);

        /// <summary>
        /// Signature for AddMainNode's Invoke. The node travels inside an object array, so the
        /// marshaled call receives the same node reference.
        /// </summary>
        public delegate void AddMainNodeDelegate(ref TreeNode folder);

        /// <summary>
        /// Loads and closes the storage file and reports its corrupt, locked and load-error states.
        /// Its OstPath keys every filter lookup and write made after loading starts.
        /// </summary>
        private readonly IOstManager ostManager;
        /// <summary>
        /// Shared filter store: read while loading to set the first ticks, then changed and saved
        /// when OK is pressed.
        /// </summary>
        private readonly FolderFilterManager filterManager;
        /// <summary>
        /// When false, every filter lookup is skipped during loading and every node, the root
        /// included, loads ticked.
        /// </summary>
        private bool hasFilters;
        /// <summary>
        /// One-shot flag: set just before a programmatic Checked change and consumed by the next
        /// AfterCheck.
        /// </summary>
        private bool ignoreCheckEvent;
        private bool fileEnabled;

        /// <summary>
        /// Designer controls are created first, then the localized texts replace the designer
        /// literals. No loading happens until Initialize is called.
        /// </summary>
        public FormFolderSelection(FolderFilterManager filterManager, IOstManager ostManager)
        {
            InitializeComponent();
            this.ostManager = ostManager;
            this.filterManager = filterManager;
            FillTexts();
        }

        /// <summary>
        /// filePath is used only for the hasFilters lookup and as the LoadStorage argument. The
        /// ignored-folder collection is passed through to LoadStorage without being read here.
        /// </summary>
        public void Initialize(string filePath, StringCollection ignoredFoldersCollection)
        {
            tvOutlookFolders.PathSeparator = "\x0002";
            // Read on the worker thread during loading, so it is computed here before
            // RunWorkerAsync starts.
            hasFilters = filterManager.Filters[filePath] != null;
            // The wait animation shows and OK stays disabled until loading completes without
            // error, so filters cannot be written from a half-built tree.
            picWaitAnimation.Visible = true;
            btnOk.Enabled = false;

            // RunWorkerAsync takes a single argument, so the path and the ignored-folder list
            // travel together as one pair. BackgroundWorker throws if it is started again while
            // still busy.
            backGrdWorkFoldersLoader.RunWorkerAsync(new KeyValuePair<string, StringCollection>(filePath, ignoredFoldersCollection));
        }

        /// <summary>
        /// Overwrites the designer's literal texts with the strings from FormFolderSelectionTexts.
        /// </summary>
        private void FillTexts()
        {
            Text = FormFolderSelectionTexts.Title;
            btnCancel.Text = FormFolderSelectionTexts.btnCancelText;
            btnHelp.Text = FormFolderSelectionTexts.btnHelpText;
            btnOk.Text = FormFolderSelectionTexts.btnOkText;
            lblDescription.Text = FormFolderSelectionTexts.lblDescriptionText;
            lblTitle.Text = FormFolderSelectionTexts.lblTitleText;
        }

        private void SetParentCheckBoxState(TreeNode node, bool value)
        {
            if (node.Parent != null)
            {
                TreeNode parent = node.Parent;
                SetParentCheckBoxState(parent, value);

                if (parent.Checked != value && !value)
                {
                    foreach (TreeNode child in parent.Nodes)
                    {
                        if (child.Checked)
                            return;
                    }
                    ignoreCheckEvent = true;
                    parent.Checked = false;
                }
                else
                {
                    ignoreCheckEvent = parent.Checked != value;
                    parent.Checked = value;
                }
                Application.DoEvents();
            }
        }

        /// <summary>
        /// Depth-first: each child gets the value before its own children do, so a click reaches
        /// every descendant. An exception on one child is swallowed, its subtree is skipped, and
        /// the walk goes on with the next sibling. DoEvents after each child lets the UI repaint
        /// during a large cascade.
        /// </summary>
        private void SetChildrenCheckBoxState(TreeNode node, bool value)
        {
            foreach (TreeNode child in node.Nodes)
            {
                try
                {
                    ignoreCheckEvent = child.Checked != value;
                    child.Checked = value;
                    SetChildrenCheckBoxState(child, value);
                }
                catch
                {
                }
                Application.DoEvents();
            }
        }

        /// <summary>
        /// Setting Checked in code to a new value raises AfterCheck again, synchronously (an
        /// unchanged value raises none under Mono). Each cascade step sets ignoreCheckEvent just
        /// before an assignment that changes the value, so that event is swallowed here and the
        /// flag clears, and only a user click starts a new cascade down the subtree.
        /// </summary>
        private void TvOutlookFoldersAfterCheck(object sender, TreeViewEventArgs e)
        {
            // Nodes.Count stays zero until AddMainNode adds the root, and nodes outside a TreeView
            // raise no AfterCheck. Ticks set during loading therefore never start a cascade.
            if (tvOutlookFolders.Nodes.Count > 0)
            {
                if (ignoreCheckEvent)
                {
                    ignoreCheckEvent = false;
                    return;
                }
                SetChildrenCheckBoxState(e.Node, e.Node.Checked);
            }
        }

        /// <summary>
        /// Any exception from the filter lookup counts as not ignored, so the folder loads ticked.
        /// </summary>
        private bool FolderIsIgnored(string folderPath)
        {
            // Both the stored filter list for OstPath and the manager's own ignore check are
            // consulted; either one marks the folder as ignored.
            if (hasFilters)
            {
                try
                {
                    if (filterManager.Filters[ostManager.OstPath].Contains(FTOutlookProvider.PathWithoutTopName(folderPath)) || ostManager.FolderIsIgnored(folderPath))
                        return true;
                }
                catch (Exception)
                {
                }
            }
            return false;
        }

        private void AddFolderNode(RecoveredFolder folder, TreeNode node)
        {
            // DoWork calls this on the worker thread, so the call is re-sent through Invoke and
            // the tree nodes are only touched on the UI thread.
            if (tvOutlookFolders.InvokeRequired)
            {
                tvOutlookFolders.Invoke(new AddFolderNodeDelegate(AddFolderNode), new object[] { folder, node });
                return;
            }

            // During loading, node is always the root, so tag.EntryId is the store root id.
            FTNodeTag tag = (FTNodeTag)node.Tag;
            TreeNode folderNode = node;
            TreeNode[] folderNodesFound;

            // Example: with root id 10, a folder whose ParentId is 10 is added straight under the
            // root. A folder with ParentId 42 is placed under the node keyed "42", found at any
            // depth.
            if (folder.ParentId == tag.EntryId)
                folderNode = folderNode.Nodes.Add(folder.Id.ToString(CultureInfo.InvariantCulture), folder.Name, (int)folder.DisplayIcon, (int)folder.DisplayIcon);
            else
            {
                // Folders not directly under the root are found by key anywhere below it. The key
                // is the folder Id as an invariant string, so a parent must already be in the tree
                // before its child arrives. Otherwise Find returns an empty array, indexing it
                // throws, and the load ends through e.Error.
                folderNodesFound = node.Nodes.Find(folder.ParentId.ToString(CultureInfo.InvariantCulture), true);
                folderNode = folderNodesFound[0].Nodes.Add(folder.Id.ToString(CultureInfo.InvariantCulture), folder.Name, (int)folder.DisplayIcon, (int)folder.DisplayIcon);
            }

            // The tag carries the id that NodeSorter compares. Child lookups use the node key
            // instead.
            folderNode.Tag = new FTNodeTag(folder.Id);
            string folderPath = folderNode.Text;

            // Builds the path from the root text down with "\" separators, e.g. "Store\Inbox\Sub".
            // This matches the FullPath that FillIgnoredFolders reads after switching
            // PathSeparator to "\".
            for (TreeNode ancestor = folderNode.Parent; ancestor != null; ancestor = ancestor.Parent)
                folderPath = ancestor.Text + @"\" + folderPath;

            // The tick is set while the root is still outside the view, so it stays on this node
            // and does not cascade.
            folderNode.Checked = !FolderIsIgnored(folderPath);
        }

        /// <summary>
        /// Runs once per load, after every folder node has been attached below storeRoot.
        /// </summary>
        private void AddMainNode(ref TreeNode storeRoot)
        {
            if (tvOutlookFolders.InvokeRequired)
            {
                tvOutlookFolders.Invoke(new AddMainNodeDelegate(AddMainNode), new object[] { storeRoot });
                return;
            }

            // The finished subtree enters the view in one Add.
            tvOutlookFolders.Nodes.Add(storeRoot);
        }

        [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")]
        private void BackGrdWorkFoldersLoaderDoWork(object sender, DoWorkEventArgs e)
        {
            // Exceptions thrown here reach RunWorkerCompleted as e.Error, which logs the message
            // and closes the dialog with Cancel. The checks run in the order corrupt, load error,
            // locked, so only the first matching message is reported.
            ostManager.LoadStorage(((KeyValuePair<string, StringCollection>)e.Argument).Key, ((KeyValuePair<string, StringCollection>)e.Argument).Value);

            if (ostManager.CorruptOst)
                throw new Exception(string.Format(Consts.ErrorCorruptFile, Environment.NewLine, ((KeyValuePair<string, StringCollection>)e.Argument).Key, string.Empty, string.Empty));

            if (ostManager.ErrorLoading)
                throw new Exception(string.Format(Consts.ErrorLoadFile, ((KeyValuePair<string, StringCollection>)e.Argument).Key));

            if (ostManager.LockedOst)
                throw new Exception(string.Format(Consts.ErrorLockedFile, Environment.NewLine, ((KeyValuePair<string, StringCollection>)e.Argument).Key, string.Empty, string.Empty));

            // The store root becomes the top node. Its Tag id is what AddFolderNode compares
            // against each folder's ParentId.
            RecoveredFolder storeRoot = ostManager.GetStorageRoot();
            TreeNode rootNode = new TreeNode(storeRoot.Name);
            rootNode.Tag = new FTNodeTag(storeRoot.Id);

            // The root is ticked unless this file's filters hold a root entry. This is set before
            // any folder is added below it.
            if (hasFilters)
                rootNode.Checked = !filterManager.Filters[ostManager.OstPath].ContainsRoot();
            else rootNode.Checked = true;

            // The loop relies on this dictionary yielding each parent before its children, for
            // both the hidden-folder skip and the node lookup by key.
            IDictionary<long, RecoveredFolder> storeFolders = ostManager.GetFolderList();
            // Example: hidden folder 5 is recorded, then child 7 with ParentId 5 is recorded, and
            // grandchild 9 with ParentId 7 is skipped as well.
            HashSet<long> leftOut = new HashSet<long>();

            foreach (RecoveredFolder folder in storeFolders.Values)
            {
                // A hidden folder is left out with every folder below it (parents come first).
                if (folder.Hidden || leftOut.Contains(folder.ParentId))
                {
                    leftOut.Add(folder.Id);
                    continue;
                }

                AddFolderNode(folder, rootNode);
            }
            rootNode.Expand();
            AddMainNode(ref rootNode);
            // e.Result hands the root to RunWorkerCompleted, which selects its first child.
            e.Result = rootNode;

            // Reached only on success. The error branch of RunWorkerCompleted closes the storage
            // otherwise.
            ostManager.CloseStorage();
        }

        /// <summary>
        /// Runs on the thread that called RunWorkerAsync, so when Initialize is called from the UI
        /// thread, controls are touched directly.
        /// </summary>
        private void BackGrdWorkFoldersLoaderRunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            if (e.Error != null)
            {
                FTLog.Error(e.Error.Message);
                // The load stopped before DoWork closed the file.
                ostManager.CloseStorage();

                DialogResult = DialogResult.Cancel;
                Close();
            }
            else if (e.Cancelled)
            {
                DialogResult = DialogResult.Cancel;
                Close();
            }
            else
            {
                // The sort runs only after every node is added. It orders siblings by folder id,
                // not by name, and casts every Tag to FTNodeTag.
                tvOutlookFolders.TreeViewNodeSorter = new NodeSorter();
                tvOutlookFolders.Sort();
                // FirstNode is null when no visible folder was added, and that leaves nothing
                // selected.
                tvOutlookFolders.SelectedNode = ((TreeNode)e.Result).FirstNode;
                // Nodes[0] is the root added by AddMainNode, scrolled into view after the sort.
                tvOutlookFolders.Nodes[0].EnsureVisible();
                picWaitAnimation.Visible = false;
                btnOk.Enabled = true;
            }
        }

        [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")]
        [SuppressMessage("Microsoft.Globalization", "CA1303:Literalsshouldbelocalized")]
        private void FillIgnoredFolders()
        {
            // With no root loaded there is nothing to record, and the method returns without
            // touching the filters.
            if (tvOutlookFolders.Nodes.Count > 0)
            {
                // OK is not enabled again here. The button's OK DialogResult closes the form after
                // the click.
                btnOk.Enabled = false;

                try
                {
                    tvOutlookFolders.Enabled = false;
                    // Switching to "\" makes child.FullPath in GetFoldersFilters produce the same
                    // strings that AddFolderNode built when it checked the loaded filters.
                    tvOutlookFolders.PathSeparator = @"\";

                    Cursor = Cursors.WaitCursor;
                    // Paired with ResumeLayout in the finally block, so layout resumes even when a
                    // filter write throws.
                    SuspendLayout();

                    // Iterates the loaded roots. AddMainNode adds one per load.
                    foreach (TreeNode rootNode in tvOutlookFolders.Nodes)
                    {
                        FTNodeTag nodeTag = (FTNodeTag)rootNode.Tag;

                        if (!fileEnabled && rootNode.Checked)
                            fileEnabled = true;

                        // An unticked root is stored as an empty path with the root flag. A ticked
                        // root removes that entry. Either way a StoreFilters entry for the file
                        // exists before GetFoldersFilters runs.
                        if (!rootNode.Checked)
                        {
                            if (filterManager.Filters.Contains(ostManager.OstPath))
                            {
                                if (!filterManager.Filters[ostManager.OstPath].ContainsRoot())
                                    filterManager.Filters[ostManager.OstPath].Add(string.Empty, true);
                            }
                            else
                            {
                                StoreFilters filtros = new StoreFilters();
                                filtros.StorageID = ostManager.OstPath;
                                filtros.Folders.Add(new Folder(string.Empty, true));
                                filterManager.Filters.StoreFilters.Add(filtros);
                            }
                        }
                        else
                        {
                            if (filterManager.Filters.Contains(ostManager.OstPath))
                            {
                                if (filterManager.Filters[ostManager.OstPath].ContainsRoot())
                                    filterManager.Filters[ostManager.OstPath].RemoveRoot();
                            }
                            else
                            {
                                StoreFilters filtros = new StoreFilters();
                                filtros.StorageID = ostManager.OstPath;
                                filterManager.Filters.StoreFilters.Add(filtros);
                            }
                        }
                        // Example: root ticked, Inbox unticked, Inbox\Sub ticked. The root entry
                        // is removed, an entry for Inbox's path is added, and any entry for Sub's
                        // path is removed.
                        GetFoldersFilters(rootNode);

                        string ostPath = ostManager.OstPath;

                        // When the root and every folder are unticked, the whole filter entry for
                        // this file is deleted, fileEnabled is cleared, and Save is not reached.
                        if (AllUnchecked(rootNode))
                        {
                            if (filterManager.Filters.Contains(ostPath))
                            {
                                filterManager.DeleteFilter(ostPath);
                                fileEnabled = false;
                            }
                            break;
                        }
                        // Save runs after each root's subtree has been reconciled in memory.
                        filterManager.Save();
                    }
                }
                catch (Exception ex)
                {
                    // The filters were not all saved: the dialog closes with Cancel, not OK.
                    FTLog.Error(ex.Message);
                    DialogResult = DialogResult.Cancel;
                }
                finally
                {
                    tvOutlookFolders.Enabled = true;
                    ResumeLayout();
                    Cursor = Cursors.Default;
                }
            }
        }

        /// <summary>
        /// True only when this node and every descendant are unticked. The first ticked node found
        /// stops the walk.
        /// </summary>
        private bool AllUnchecked(TreeNode nodo)
        {
            if (nodo.Checked)
                return false;

            foreach (TreeNode child in nodo.Nodes)
            {
                if (!AllUnchecked(child))
                    return false;
            }
            return true;
        }

        [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")]
        [SuppressMessage("Microsoft.Globalization", "CA1307:SpecifyStringComparison", MessageId = "System.String.Equals(System.String,System.StringComparison)")]
        private void GetFoldersFilters(TreeNode nodo)
        {
            // Recursion runs whether or not a child is ticked. Every unticked descendant therefore
            // gets its own entry, even under an unticked parent, and ticked ones drop any stale
            // entry.
            foreach (TreeNode child in nodo.Nodes)
            {
                try
                {
                    // FullPath joins node texts with "\" because FillIgnoredFolders switched
                    // PathSeparator before this walk. The top name is then stripped, so the stored
                    // path leaves out the store root.
                    if (!string.IsNullOrEmpty(child.FullPath))
                    {
                        string folderPath = FTOutlookProvider.PathWithoutTopName(child.FullPath);

                        if (!child.Checked)
                        {
                            // Without an entry for the file, a new StoreFilters is created holding
                            // just this path. Later siblings then take the Contains branch.
                            if (filterManager.Filters.Contains(ostManager.OstPath))
                            {
                                // The Contains check keeps a path from being added twice when the
                                // dialog is confirmed again with the same selection.
                                if (!filterManager.Filters[ostManager.OstPath].Contains(folderPath))
                                    filterManager.Filters[ostManager.OstPath].Add(folderPath, false);
                            }
                            else
                            {
                                StoreFilters filtros = new StoreFilters();
                                filtros.StorageID = ostManager.OstPath;
                                filtros.Folders.Add(new Folder(folderPath, false));
                                filterManager.Filters.StoreFilters.Add(filtros);
                            }
                        }
                        else
                        {
                            // A ticked child with no file entry still creates an empty one, so
                            // later lookups by OstPath find it.
                            if (filterManager.Filters.Contains(ostManager.OstPath))
                            {
                                if (filterManager.Filters[ostManager.OstPath].Contains(folderPath))
                                    filterManager.Filters[ostManager.OstPath].Remove(folderPath);
                            }
                            else
                            {
                                StoreFilters filtros = new StoreFilters();
                                filtros.StorageID = ostManager.OstPath;
                                filterManager.Filters.StoreFilters.Add(filtros);
                            }
                        }
                    }
                    // Shares the try with the child's own write, so an exception skips that
                    // child's subtree and moves on to the next sibling.
                    GetFoldersFilters(child);
                }
                catch(Exception) { }

            }
        }

        /// <summary>
        /// The button's DialogResult is applied before Click handlers run. A Cancel set inside
        /// FillIgnoredFolders therefore replaces OK, and the form closes after this returns.
        /// </summary>
        private void BtnOkClick(object sender, EventArgs e)
        {
            try
            {
                FillIgnoredFolders();
            }
            catch (Exception exception)
            {
                // Only logged: the dialog result is left as it stands.
                FTLog.Error(exception.Message);
            }
        }

        #region Codigo generado por el Diseñador de Windows Forms

        /// <summary>
        /// Designer container that owns ImageList1. It is disposed with the form.
        /// </summary>
        private IContainer components;

        /// <summary>
        /// Disposes designer components only when called with disposing true, then lets the base
        /// form release its handle.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                    components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Wires AfterCheck, the OK click, DoWork and RunWorkerCompleted. ImageList1's indexes are
        /// the ones picked by casting folder.DisplayIcon in AddFolderNode. The PathSeparator set
        /// here is replaced in Initialize and again in FillIgnoredFolders.
        /// </summary>
        [SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling")]
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormFolderSelection));
            PanelTop = new System.Windows.Forms.Panel();
            lblDescription = new System.Windows.Forms.Label();
            lblTitle = new System.Windows.Forms.Label();
            PictureBox1 = new System.Windows.Forms.PictureBox();
            tvOutlookFolders = new JaldaRel.CustomUI.FTTreeView();
            ImageList1 = new System.Windows.Forms.ImageList(components);
            btnHelp = new System.Windows.Forms.Button();
            btnCancel = new System.Windows.Forms.Button();
            btnOk = new System.Windows.Forms.Button();
            backGrdWorkFoldersLoader = new System.ComponentModel.BackgroundWorker();
            picWaitAnimation = new System.Windows.Forms.PictureBox();
            PanelTop.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(PictureBox1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(picWaitAnimation)).BeginInit();
            this.SuspendLayout();
            // 
            // PanelTop
            // 
            PanelTop.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            PanelTop.BackColor = System.Drawing.SystemColors.Window;
            PanelTop.Controls.Add(lblDescription);
            PanelTop.Controls.Add(lblTitle);
            PanelTop.Controls.Add(PictureBox1);
            PanelTop.Location = new System.Drawing.Point(0, 0);
            PanelTop.Name = "PanelTop";
            PanelTop.Size = new System.Drawing.Size(472, 58);
            PanelTop.TabIndex = 1;
            // 
            // lblDescription
            // 
            lblDescription.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            lblDescription.Font = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            lblDescription.Location = new System.Drawing.Point(57, 34);
            lblDescription.Name = "lblDescription";
            lblDescription.Size = new System.Drawing.Size(392, 14);
            lblDescription.TabIndex = 2;
            lblDescription.Text = "Select Folders you want to backup and click \"OK\"";
            // 
            // lblTitle
            // 
            lblTitle.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            lblTitle.AutoEllipsis = true;
            lblTitle.Font = new System.Drawing.Font("Tahoma", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            lblTitle.Location = new System.Drawing.Point(55, 9);
            lblTitle.Name = "lblTitle";
            lblTitle.Size = new System.Drawing.Size(393, 19);
            lblTitle.TabIndex = 1;
            lblTitle.Text = "Outlook Data Backup Settings";
            // 
            // PictureBox1
            // 
            PictureBox1.Image = ((System.Drawing.Image)(resources.GetObject("PictureBox1.Image")));
            PictureBox1.Location = new System.Drawing.Point(13, 12);
            PictureBox1.Name = "PictureBox1";
            PictureBox1.Size = new System.Drawing.Size(32, 32);
            PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            PictureBox1.TabIndex = 0;
            PictureBox1.TabStop = false;
            // 
            // tvOutlookFolders
            // 
            tvOutlookFolders.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            tvOutlookFolders.CheckBoxes = true;
            tvOutlookFolders.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            tvOutlookFolders.IgnoreEvents = false;
            tvOutlookFolders.ImageIndex = 0;
            tvOutlookFolders.ImageList = ImageList1;
            tvOutlookFolders.Location = new System.Drawing.Point(12, 71);
            tvOutlookFolders.Name = "tvOutlookFolders";
            tvOutlookFolders.PathSeparator = "¶";
            tvOutlookFolders.SelectedImageIndex = 0;
            tvOutlookFolders.ShowNodeToolTips = true;
            tvOutlookFolders.Size = new System.Drawing.Size(448, 380);
            tvOutlookFolders.TabIndex = 2;
            tvOutlookFolders.AfterCheck += TvOutlookFoldersAfterCheck;
            // 
            // ImageList1
            // 
            ImageList1.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("ImageList1.ImageStream")));
            ImageList1.TransparentColor = System.Drawing.Color.Transparent;
            ImageList1.Images.SetKeyName(0, "calendar_16x16.ico");
            ImageList1.Images.SetKeyName(1, "outbox_16x16.ico");
            ImageList1.Images.SetKeyName(2, "personal_folders_home_16x16.ico");
            ImageList1.Images.SetKeyName(3, "dist_list_16x16.ico");
            ImageList1.Images.SetKeyName(4, "drafts_16x16.ico");
            ImageList1.Images.SetKeyName(5, "inbox_16x16.ico");
            ImageList1.Images.SetKeyName(6, "post_16x16.ico");
            ImageList1.Images.SetKeyName(7, "journal_16x16.ico");
            ImageList1.Images.SetKeyName(8, "note_16x16.ico");
            ImageList1.Images.SetKeyName(9, "PST_16x16.ico");
            ImageList1.Images.SetKeyName(10, "junk_email_16x16.ico");
            ImageList1.Images.SetKeyName(11, "task_16x16.ico");
            ImageList1.Images.SetKeyName(12, "mail_16x16.ico");
            ImageList1.Images.SetKeyName(13, "personal_folders_storage_16x16.ico");
            ImageList1.Images.SetKeyName(14, "contact_16x16.ico");
            ImageList1.Images.SetKeyName(15, "deleted_items_16x16.ico");
            ImageList1.Images.SetKeyName(16, "search_folders_16x16.ico");
            ImageList1.Images.SetKeyName(17, "sent_items_16x16.ico");
            ImageList1.Images.SetKeyName(18, "");
            // 
            // btnHelp
            // 
            btnHelp.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            btnHelp.Location = new System.Drawing.Point(12, 470);
            btnHelp.Name = "btnHelp";
            btnHelp.Size = new System.Drawing.Size(76, 24);
            btnHelp.TabIndex = 24;
            btnHelp.Text = "Help";
            btnHelp.UseVisualStyleBackColor = true;
            // 
            // btnCancel
            // 
            btnCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            btnCancel.Location = new System.Drawing.Point(384, 470);
            btnCancel.Name = "btnCancel";
            btnCancel.Size = new System.Drawing.Size(76, 24);
            btnCancel.TabIndex = 25;
            btnCancel.Text = "Cancel";
            btnCancel.UseVisualStyleBackColor = true;
            // 
            // btnOk
            // 
            btnOk.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            btnOk.DialogResult = System.Windows.Forms.DialogResult.OK;
            btnOk.Location = new System.Drawing.Point(302, 470);
            btnOk.Name = "btnOk";
            btnOk.Size = new System.Drawing.Size(76, 24);
            btnOk.TabIndex = 26;
            btnOk.Text = "OK";
            btnOk.UseVisualStyleBackColor = true;
            btnOk.Click += BtnOkClick;
            // 
            // backGrdWorkFoldersLoader
            // 
            backGrdWorkFoldersLoader.WorkerSupportsCancellation = true;
            backGrdWorkFoldersLoader.DoWork += BackGrdWorkFoldersLoaderDoWork;
            backGrdWorkFoldersLoader.RunWorkerCompleted += BackGrdWorkFoldersLoaderRunWorkerCompleted;
            // 
            // picWaitAnimation
            // 
            picWaitAnimation.Image = Ost2Pst.Manager.Properties.Resources.wait_animation;
            picWaitAnimation.Location = new System.Drawing.Point(211, 228);
            picWaitAnimation.Name = "picWaitAnimation";
            picWaitAnimation.Size = new System.Drawing.Size(50, 50);
            picWaitAnimation.TabIndex = 23;
            picWaitAnimation.TabStop = false;
            // 
            // FormFolderSelection
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(472, 506);
            this.Controls.Add(btnOk);
            this.Controls.Add(btnCancel);
            this.Controls.Add(btnHelp);
            this.Controls.Add(picWaitAnimation);
            this.Controls.Add(tvOutlookFolders);
            this.Controls.Add(PanelTop);
            this.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(186)));
            this.MinimizeBox = false;
            this.MinimumSize = new System.Drawing.Size(480, 540);
            this.Name = "FormFolderSelection";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Ost2Pst – Outlook Data Convert Settings";
            PanelTop.ResumeLayout(false);
            PanelTop.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(PictureBox1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(picWaitAnimation)).EndInit();
            this.ResumeLayout(false);

        }

        /// <summary>
        /// Header panel with the icon, title and description labels. Its texts are replaced by
        /// FillTexts.
        /// </summary>
        internal Panel PanelTop;
        internal Label lblDescription;
        internal Label lblTitle;
        internal PictureBox PictureBox1;
        /// <summary>
        /// Check-box tree holding the store root and its folders. Its node keys are folder ids, its
        /// Tags are FTNodeTag.
        /// </summary>
        private FTTreeView tvOutlookFolders;
        /// <summary>
        /// Folder icons, indexed by the display icon value of each folder.
        /// </summary>
        internal ImageList ImageList1;
        /// <summary>
        /// Shown while the worker loads and hidden only after a successful load.
        /// </summary>
        internal PictureBox picWaitAnimation;
        internal Button btnHelp;
        internal Button btnCancel;
        /// <summary>
        /// Disabled until loading succeeds. Its Click handler writes the filters before the form
        /// closes with OK.
        /// </summary>
        internal Button btnOk;
        /// <summary>
        /// Runs DoWork off the UI thread. Starting it again while it is still busy throws.
        /// </summary>
        private BackgroundWorker backGrdWorkFoldersLoader;
        #endregion
    }

    /// <summary>
    /// Holds the folder id of a tree node. On the root it holds the store root id, which
    /// AddFolderNode compares with ParentId to attach top-level folders directly.
    /// </summary>
    public class FTNodeTag
    {
        /// <summary>
        /// Set once in the constructor and exposed read-only, so a node's id cannot change after
        /// creation.
        /// </summary>
        private readonly long entryId;

        public FTNodeTag(long entryId)
        {
            this.entryId = entryId;
        }

        public long EntryId
        {
            get { return entryId; }
        }
    }

    /// <summary>
    /// Ascending by the EntryId stored in each node's Tag. Equal ids compare as 0.
    /// </summary>
    public class NodeSorter : System.Collections.IComparer
    {
        /// <summary>
        /// Both casts throw when either node's Tag is not an FTNodeTag. Explicit comparisons avoid
        /// subtracting longs, which can overflow for far-apart ids. Example: ids 3 and 12 return
        /// -1, so id 3 sorts first.
        /// </summary>
        public int Compare(object x, object y)
        {
            TreeNode tx = (TreeNode)x;
            TreeNode ty = (TreeNode)y;

            FTNodeTag tagX = (FTNodeTag)tx.Tag;
            FTNodeTag tagY = (FTNodeTag)ty.Tag;

            if (tagX.EntryId < tagY.EntryId)
                return -1;

            if (tagX.EntryId > tagY.EntryId)
                return 1;

            return 0;
        }
    }
}
