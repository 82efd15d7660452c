/*
 * Drives the folder selection dialog end to end. Each test writes a store file, and sometimes a
 * saved filter, then opens the dialog through OstManager.DisplayFolders. A timer on the same UI
 * thread waits until OK is enabled, then ticks or unticks tree nodes and presses OK or Cancel.
 * Afterwards the tests reread the settings from disk with a fresh FolderFilterManager and reload
 * the store to see which folders GetConvertList returns. Store files and helpers come from
 * OstManagerTests, and each test uses its own new temporary folder.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using JaldaRel.Helpers;
using Ost2Pst.Data.Classes;
using Ost2Pst.Manager;
using Ost2Pst.Manager.FolderList;
using Xunit;

namespace Ost2.Tests
{
    /// <summary>
    /// The folder selection dialog (OstManager.DisplayFolders), driven through its own controls under Xvfb.
    /// </summary>
    public class FormFolderSelectionTests
    {
        /// <summary>
        /// Shows the dialog on the UI thread; once the folders are loaded (OK enabled) act gets the form.
        /// </summary>
        private static DialogResult RunDialog(OstManager manager, string path, Action<Form> act)
        {
            // Written inside the lambda but read after UiThread.Run returns, so the value returned
            // here is only meaningful once Run has waited for the lambda to finish.
            DialogResult result = DialogResult.None;
            UiThread.Run(() =>
            {
                // A Windows Forms timer raises Tick on the thread that owns it, so the handler can
                // touch the dialog's controls directly; disposing it after DisplayFolders returns
                // also stops it if act was never reached.
                using (System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = 100 })
                {
                    timer.Tick += (s, e) =>
                    {
                        Form form = Application.OpenForms.OfType<FormFolderSelection>().FirstOrDefault();
                        // Polls every 100 ms: the form may not exist yet, and OK stays disabled
                        // until the folders are loaded, so both checks must pass before act runs.
                        if (form != null && Find<Button>(form, "btnOk").Enabled)
                        {
                            // Stopped before act so that a tick arriving while act runs, or after
                            // it closes the form, cannot call act a second time.
                            timer.Stop();
                            act(form);
                        }
                    };
                    timer.Start();
                    // The timer is started first so polling is already live while the dialog is
                    // up; the empty skip list passed here skips no folder.
                    result = manager.DisplayFolders(path, OstManagerTests.Skip());
                }
            });
            return result;
        }

        /// <summary>
        /// Searches nested containers too; Single throws when no control or more than one has that
        /// name, failing the test instead of acting on the wrong control.
        /// </summary>
        private static T Find<T>(Form form, string name) where T : Control => (T)form.Controls.Find(name, true).Single();

        private static TreeNode Root(Form form) => Find<TreeView>(form, "tvOutlookFolders").Nodes[0];

        /// <summary>
        /// Looks only at the root's direct children, matched by display text, so a subfolder such
        /// as Sub cannot be reached this way.
        /// </summary>
        private static TreeNode Node(Form form, string name) => Root(form).Nodes.Cast<TreeNode>().Single(n => n.Text == name);

        private static string[] ConvertList(OstManager manager, string path)
        {
            manager.LoadStorage(path, OstManagerTests.Skip());
            // Names come back in the order GetConvertList yields them, and the assertions compare
            // that order exactly.
            string[] names = manager.GetConvertList().Values.Cast<RecoveredFolder>().Select(f => f.Name).ToArray();
            manager.CloseStorage();
            return names;
        }

        /// <summary>A filter saved before the dialog opens: Calendar and Inbox\Sub left out.</summary>
        private static void SaveCalendarFilter(string settings, string path)
        {
            FolderFilterManager filters = new FolderFilterManager(settings);
            // The store's entry has to exist before the indexer below can return it; it is keyed
            // by the store file's full path.
            filters.Filters.StoreFilters.Add(new StoreFilters { StorageID = path });
            // False records the folder as unticked; a subfolder is named by its path below the
            // store name, joined with a backslash.
            filters.Filters[path].Add("Calendar", false);
            filters.Filters[path].Add(@"Inbox\Sub", false);
            filters.Save();
        }

        [Fact]
        public void UntickedFoldersAreSavedAndLeftOutOfTheConvertList()
        {
            string dir = OstManagerTests.NewFolder();
            string pst = OstManagerTests.MakeStore(dir, ".pst");
            string settings = Path.Combine(dir, "Settings");
            OstManager manager = new OstManager(new FolderFilterManager(settings));
            string title = null;
            // Both stay null if act never runs, which makes the asserts below fail.
            string[] shown = null;

            DialogResult result = RunDialog(manager, pst, form =>
            {
                title = form.Text;
                // Collects the root's text followed by the ticked top-level folders: with no saved
                // filter every visible folder starts ticked, and Hidden is not among them.
                shown = Root(form).Nodes.Cast<TreeNode>().Where(n => n.Checked).Select(n => n.Text).Prepend(Root(form).Text).ToArray();
                Node(form, "Inbox").Checked = false;
                Find<Button>(form, "btnOk").PerformClick();
            });

            Assert.Equal(DialogResult.OK, result);
            Assert.Equal("Ost2Pst – Outlook Data Convert Settings", title);
            Assert.Equal(new[] { "mail", "Inbox", "Calendar", "Skipped" }, shown);
            FolderFilterManager saved = new FolderFilterManager(settings);
            Assert.True(saved.IsFilterOn(pst));
            // Unticking Inbox also recorded its subfolder Inbox\Sub, while the root itself is not
            // stored as unticked.
            Assert.True(saved.Filters[pst].Contains("Inbox") && saved.Filters[pst].Contains(@"Inbox\Sub"));
            Assert.False(saved.Filters[pst].ContainsRoot());
            // Inbox and Sub drop out; Skipped stays because ConvertList passes an empty skip list.
            Assert.Equal(new[] { "Calendar", "Skipped" }, ConvertList(manager, pst));
        }

        [Fact]
        public void CancelKeepsTheSavedFilter()
        {
            string dir = OstManagerTests.NewFolder();
            string ost = OstManagerTests.MakeStore(dir, ".ost");
            // A hidden folder that holds a subfolder (id 8): both are left out of the tree.
            File.WriteAllText(ost, File.ReadAllText(ost).Replace("hidden='true'>", "hidden='true'><folder id='8' name='Sync Settings' class='IPF.Note'/>"));
            string settings = Path.Combine(dir, "Settings");
            SaveCalendarFilter(settings, ost);
            // The exact text of the settings file is compared after Cancel: it must be unchanged
            // even though Inbox was unticked in the dialog.
            string file = Path.Combine(settings, FolderFilterManager.FileName);
            string before = File.ReadAllText(file);
            // Start values the dialog cannot produce, so a skipped act fails the asserts.
            bool calendarTicked = true;
            int hiddenNodes = -1;

            DialogResult result = RunDialog(new OstManager(new FolderFilterManager(settings)), ost, form =>
            {
                calendarTicked = Node(form, "Calendar").Checked;
                // TreeNodeCollection.Find matches node keys at every level, so this counts nodes
                // keyed by the hidden folder's id 6 and its added subfolder's id 8.
                hiddenNodes = Root(form).Nodes.Find("6", true).Length + Root(form).Nodes.Find("8", true).Length;
                Node(form, "Inbox").Checked = false;
                Find<Button>(form, "btnCancel").PerformClick();
            });

            Assert.Equal(DialogResult.Cancel, result);
            Assert.False(calendarTicked);
            Assert.Equal(0, hiddenNodes);
            Assert.Equal(before, File.ReadAllText(file));
        }

        [Fact]
        public void UntickingEverythingDeletesTheFilter()
        {
            string dir = OstManagerTests.NewFolder();
            string ost = OstManagerTests.MakeStore(dir, ".ost");
            string settings = Path.Combine(dir, "Settings");
            SaveCalendarFilter(settings, ost);
            OstManager manager = new OstManager(new FolderFilterManager(settings));

            // Inbox's subfolder is already unticked, so unticking Inbox changes no node below it.
            DialogResult result = RunDialog(manager, ost, form =>
            {
                Node(form, "Inbox").Checked = false;
                // Unticking the root last leaves nothing ticked; the asserts show such a filter is
                // removed from the settings instead of saved.
                Root(form).Checked = false;
                Find<Button>(form, "btnOk").PerformClick();
            });

            Assert.Equal(DialogResult.OK, result);
            Assert.Null(new FolderFilterManager(settings).Filters[ost]);
            // With no filter left the whole visible tree is converted, Sub and Calendar included,
            // parents before their subfolders.
            Assert.Equal(new[] { "Inbox", "Sub", "Calendar", "Skipped" }, ConvertList(manager, ost));
        }

        [Fact]
        public void CorruptFileClosesTheDialogWithCancel()
        {
            string dir = OstManagerTests.NewFolder();
            string corrupt = Path.Combine(dir, "corrupt.ost");
            File.WriteAllText(corrupt, "not a store");

            // The settings folder is the test folder itself; act fails the test if OK is ever
            // enabled, so the dialog has to close by itself and return Cancel.
            DialogResult result = RunDialog(new OstManager(new FolderFilterManager(dir)), corrupt, form => Assert.Fail("loaded"));

            Assert.Equal(DialogResult.Cancel, result);
        }
    }
}
