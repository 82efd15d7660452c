/*
 * Runs OstManager against store files written as XML by MakeStore. The tests cover loading a
 * store, the folder and item lists, the skip list and convert list, the fault flags set by
 * LoadStorage, and conversion into new PST files. Converted files are reopened with Store.Open to
 * check their folders, items and flags. One manager is reused across several loads within a test,
 * so the assertions also show which state each load or conversion resets.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.IO;
using System.Linq;
using JaldaRel.Helpers;
using Ost2Pst.Data.Classes;
using Ost2Pst.Data.Enums;
using Ost2Pst.Manager;
using Redemption.StubStore;
using Xunit;

namespace Ost2.Tests
{
    /// <summary>
    /// Open and browse an OST/PST file, convert it into a new PST (stand-in store files).
    /// </summary>
    public class OstManagerTests
    {
        /// <summary>
        /// Internal so the dialog tests share it; the GUID suffix gives each call a new folder.
        /// </summary>
        internal static string NewFolder()
        {
            string dir = Path.Combine(Path.GetTempPath(), "ost2-manager-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        /// <summary>
        /// Builds one item element with message class, subject and flags properties; extra is
        /// spliced in as raw XML before the closing tag, and associated adds the associated
        /// attribute.
        /// </summary>
        private static string Item(int id, string messageClass, string subject, int flags, string extra = "", bool associated = false) =>
            "<item id='" + id + "'" + (associated ? " associated='true'" : "") + ">" +
            "<prop tag='001A001F'>" + messageClass + "</prop><prop tag='0037001F'>" + subject + "</prop>" +
            "<prop tag='0E070003'>" + flags + "</prop>" + extra + "</item>";

        /// <summary>
        /// Writes a store file "mail.ost" or "mail.pst": Inbox (4 items, subfolder Sub), Calendar, a hidden folder
        /// and a folder named Skipped.
        /// </summary>
        internal static string MakeStore(string dir, string extension)
        {
            string path = Path.Combine(dir, "mail" + extension);
            // The IPM root folder's name differs by extension, yet folder paths start at the store
            // name, so both kinds give paths such as mail\Inbox.
            string ipmRoot = extension == ".ost" ? "IPM_SUBTREE" : "Top of Personal Folders";
            // Item 10 carries a sender, received time, size and an attachment whose hex text 6869
            // reads back as the bytes 0x68, 0x69; item 11 is the private one, 12 the associated
            // one, 13 a rule, and 14 in Sub has flags 0.
            File.WriteAllText(path,
                "<store guid='" + Guid.NewGuid() + "' name='mail'><folder id='1' name='Root'>" +
                "<folder id='2' name='" + ipmRoot + "' ipmRoot='true' class='IPF.Note'>" +
                "<folder id='3' name='Inbox' class='IPF.Note'>" +
                Item(10, "IPM.Note", "Hello", 1, "<prop tag='0C1A001F'>Ann</prop><prop tag='0E060040'>2024-01-02T03:04:05Z</prop><prop tag='0E080003'>1234</prop><attachment name='a.txt'>6869</attachment>") +
                Item(11, "IPM.Note", "Private", 1, "<prop tag='00360003'>2</prop>") +
                Item(12, "IPM.Configuration.View", "Assoc", 1, "", true) +
                Item(13, "IPM.Configuration.Rule", "Rule", 1) +
                "<folder id='4' name='Sub' class='IPF.Note'>" + Item(14, "IPM.Note", "Deep", 0) + "</folder>" +
                "</folder>" +
                "<folder id='5' name='Calendar' class='IPF.Appointment'>" + Item(15, "IPM.Appointment", "Meet", 1) + "</folder>" +
                "<folder id='6' name='Hidden' class='IPF.Note' hidden='true'>" + Item(16, "IPM.Note", "H", 1) + "</folder>" +
                "<folder id='7' name='Skipped' class='IPF.Note'>" + Item(17, "IPM.Note", "S", 1) + "</folder>" +
                "</folder></folder></store>");
            return path;
        }

        internal static StringCollection Skip(params string[] folders)
        {
            // With no arguments the collection is empty and nothing is skipped.
            StringCollection skip = new StringCollection();
            skip.AddRange(folders);
            return skip;
        }

        /// <summary>
        /// BackgroundWorker.ReportProgress throws unless WorkerReportsProgress is true, so the
        /// worker is built ready for the progress that the load and convert calls report.
        /// </summary>
        private static BackgroundWorker Worker() =>
            new BackgroundWorker { WorkerReportsProgress = true, WorkerSupportsCancellation = true };

        [Fact]
        public void OpenAndBrowseListsFoldersItemsAndConvertList()
        {
            string dir = NewFolder();
            string ost = MakeStore(dir, ".ost");
            OstManager manager = new OstManager(new FolderFilterManager(Path.Combine(dir, "Settings")));

            // Skipped is given bare here and still matches the folder mail\Skipped.
            manager.LoadStorage(ost, Skip("Skipped"));

            Assert.False(manager.ErrorLoading || manager.CorruptOst || manager.LockedOst);
            Assert.Equal(ost, manager.OstPath);
            Assert.Equal("mail", manager.GetStorageRoot().Name);
            Dictionary<string, RecoveredFolder> byPath = manager.GetFolderList().Values.ToDictionary(f => f.Path);
            // Sorted ordinally: all five folders below the store name appear, hidden and skipped
            // ones included, while Root and the IPM root folder do not.
            Assert.Equal(new[] { @"mail\Calendar", @"mail\Hidden", @"mail\Inbox", @"mail\Inbox\Sub", @"mail\Skipped" }, byPath.Keys.OrderBy(p => p, StringComparer.Ordinal));
            Assert.Equal("Inbox", byPath[@"mail\Inbox\Sub"].Parent.Name);
            Assert.Equal(byPath[@"mail\Inbox"].Id, byPath[@"mail\Inbox\Sub"].ParentId);
            // Icons follow the folder class: IPF.Appointment gives Calendar, IPF.Note gives Notes.
            Assert.Equal(FolderIcon.Calendar, byPath[@"mail\Calendar"].DisplayIcon);
            Assert.Equal(FolderIcon.Notes, byPath[@"mail\Inbox"].DisplayIcon);
            Assert.True(byPath[@"mail\Hidden"].Hidden);
            Assert.False(byPath[@"mail\Inbox"].Hidden);

            // Items are keyed by the item id from the store file.
            RecoveredItem hello = manager.GetItemsList(byPath[@"mail\Inbox"].Id)[10];
            Assert.Equal("Ann", hello.From);
            Assert.Equal("Hello", hello.Subject);
            // The stored time is UTC and comes back converted to local time.
            Assert.Equal(new DateTime(2024, 1, 2, 3, 4, 5, DateTimeKind.Utc).ToLocalTime(), hello.Received);
            Assert.Equal(1234, hello.Size);
            Assert.True(hello.HasAttachement);

            Assert.True(manager.FolderIsIgnored(@"mail\Skipped"));
            Assert.False(manager.FolderIsIgnored(@"mail\Inbox"));
            // The convert list drops Hidden and Skipped and keeps parents before their subfolders.
            Assert.Equal(new[] { @"mail\Inbox", @"mail\Inbox\Sub", @"mail\Calendar" },
                manager.GetConvertList().Values.Cast<RecoveredFolder>().Select(f => f.Path));
            manager.CloseStorage();

            // The overload that a run's worker calls: a .pst (folders below the IPM root) and the loading share.
            string pst = MakeStore(NewFolder(), ".pst");
            int lastProgress = 20;
            // lastProgress is passed by reference and moves from 20 to 30 during this load.
            manager.LoadStorage(Worker(), new DoWorkEventArgs(null), pst, 1, ref lastProgress, Skip("Skipped"));
            Assert.False(manager.ErrorLoading || manager.CorruptOst || manager.LockedOst);
            Assert.Equal(30, lastProgress);
            Assert.Equal(new[] { @"mail\Inbox", @"mail\Inbox\Sub", @"mail\Calendar" }, manager.GetConvertList().Values.Cast<RecoveredFolder>().Select(f => f.Path));

            // Loaded again with other folders to skip, named from the store's name down.
            manager.LoadStorage(ost, Skip(@"\mail\Inbox\Sub"));
            Assert.True(manager.FolderIsIgnored(@"mail\Inbox\Sub"));
            Assert.False(manager.FolderIsIgnored(@"mail\Skipped"));
            manager.Dispose();
        }

        [Fact]
        public void LoadStorageSetsOneFlagPerFault()
        {
            string dir = NewFolder();
            OstManager manager = new OstManager(new FolderFilterManager(dir));

            manager.LoadStorage(Path.Combine(dir, "missing.ost"), Skip());
            Assert.True(manager.ErrorLoading);

            string text = Path.Combine(dir, "notes.txt");
            File.WriteAllText(text, "x");
            manager.LoadStorage(text, Skip());
            Assert.True(manager.ErrorLoading);

            string corrupt = Path.Combine(dir, "corrupt.ost");
            // A store element cut off inside its first attribute: unlike the missing file and the
            // text file, this sets CorruptOst and clears ErrorLoading.
            File.WriteAllText(corrupt, "<store guid='");
            manager.LoadStorage(corrupt, Skip());
            Assert.True(manager.CorruptOst);
            Assert.False(manager.ErrorLoading);

            string ost = MakeStore(dir, ".ost");
            // FileShare.None makes any other open of the file fail with a sharing error while this
            // stream lives; the load reports LockedOst and leaves no root loaded.
            using (new FileStream(ost, FileMode.Open, FileAccess.ReadWrite, FileShare.None))
            {
                manager.LoadStorage(ost, Skip());
                Assert.True(manager.LockedOst);
                Assert.False(manager.CorruptOst);
                Assert.Null(manager.GetStorageRoot());
            }

            // The worker overload opens the file on its own thread, which reports the fault.
            int lastProgress = 0;
            // This load also clears LockedOst, left over from the previous call.
            manager.LoadStorage(Worker(), new DoWorkEventArgs(null), corrupt, 1, ref lastProgress, Skip());
            Assert.True(manager.CorruptOst);
            Assert.False(manager.LockedOst);

            // With the lock released, a normal load clears all three flags and loads a root.
            manager.LoadStorage(ost, Skip());
            Assert.False(manager.ErrorLoading || manager.CorruptOst || manager.LockedOst);
            Assert.NotNull(manager.GetStorageRoot());
        }

        [Fact]
        public void ConvertWritesNumberedPstWithFoldersItemsAndCounts()
        {
            string dir = NewFolder();
            string ost = MakeStore(dir, ".ost");
            string dest = NewFolder();
            OstManager manager = new OstManager(new FolderFilterManager(Path.Combine(dir, "Settings")));
            BackgroundWorker worker = Worker();
            List<ProgressStages> stages = new List<ProgressStages>();
            // Collects the stage of every ProgressReport passed in UserState.
            worker.ProgressChanged += (s, e) => stages.Add(((ProgressReport)e.UserState).Stage);
            ArrayList created = new ArrayList();
            int lastProgress = 0;

            manager.LoadStorage(ost, Skip("Skipped"));
            // The final false leaves private items out; created gathers the path of each file
            // written and is shared with the later conversions.
            manager.OstConverter.DoConvert(worker, new DoWorkEventArgs(null), dest, ref created, 1, ref lastProgress, false);
            // The cast exposes the counters; this same object is read again after the second
            // conversion.
            OstConverter converter = (OstConverter)manager.OstConverter;
            converter.Close();
            manager.CloseStorage();

            Assert.Equal(new[] { Path.Combine(dest, "mail.pst") }, created.Cast<string>());
            // First run: Inbox, Sub and Calendar are converted; Hello, Rule, Deep and Meet are
            // processed, Private and Assoc are skipped, 6 in all; items in Hidden and Skipped are
            // not counted.
            Assert.Equal(3, converter.FoldersCount);
            Assert.Equal(4, converter.ProcessedItemsCount);   // Hello, Rule, Deep, Meet
            Assert.Equal(2, converter.SkippedItemsCount);     // the private and the associated item
            Assert.Equal(0, converter.ErrorItemsCount);
            Assert.Equal(6, converter.TotalItemsCount);
            Assert.Contains(ProgressStages.LoadingNotConFileItems, stages);
            Assert.Contains(ProgressStages.CopyingNotConItems, stages);

            Store pst = Store.Open((string)created[0]);
            Assert.DoesNotContain(pst.IpmRoot.Folders, f => f.Name == "Hidden" || f.Name == "Skipped");
            StoreFolder inbox = pst.IpmRoot.Folders.Single(f => f.Name == "Inbox");
            StoreItem hello = inbox.Items.Single();
            Assert.Equal("Hello", hello.Get(PropTags.PR_SUBJECT));
            Assert.Equal("a.txt", hello.Attachments.Single().Key);
            Assert.Equal(new byte[] { 0x68, 0x69 }, hello.Attachments.Single().Value);
            // Hello's flags 1 keep the read bit set, while Deep's flags 0 leave it clear below.
            Assert.Equal(PropTags.MsgFlagRead, (int)hello.Get(PropTags.PR_MESSAGE_FLAGS) & PropTags.MsgFlagRead);
            // The rule item goes among the folder's hidden items instead of its ordinary items,
            // which hold Hello alone.
            Assert.Equal("IPM.Configuration.Rule", inbox.HiddenItems.Single().Get(PropTags.PR_MESSAGE_CLASS));
            StoreItem deep = inbox.Folders.Single(f => f.Name == "Sub").Items.Single();
            Assert.Equal(0, (int)deep.Get(PropTags.PR_MESSAGE_FLAGS) & PropTags.MsgFlagRead);
            StoreFolder calendar = pst.IpmRoot.Folders.Single(f => f.Name == "Calendar");
            Assert.Equal("IPM.Appointment", calendar.Items.Single().Get(PropTags.PR_MESSAGE_CLASS));

            // A second conversion never overwrites: mail0.pst; with private items this time.
            manager.LoadStorage(ost, Skip("Skipped"));
            manager.OstConverter.DoConvert(worker, new DoWorkEventArgs(null), dest, ref created, 1, ref lastProgress, true);
            manager.OstConverter.Close();
            manager.CloseStorage();
            // mail.pst already exists, so the second output becomes mail0.pst, and created now
            // holds both paths.
            Assert.Equal(Path.Combine(dest, "mail0.pst"), created[1]);
            // Counts restart for each conversion: 5 now, with Private joining Hello, Rule, Deep
            // and Meet, not 4 carried over plus 5.
            Assert.Equal(5, converter.ProcessedItemsCount);
            Assert.Equal(new[] { "Hello", "Private" },
                Store.Open((string)created[1]).IpmRoot.Folders.Single(f => f.Name == "Inbox").Items.Select(i => (string)i.Get(PropTags.PR_SUBJECT)));

            // A .pst whose top folder's name begins with the file's name: that folder stays a folder.
            string archive = Path.Combine(dir, "Archive.pst");
            // A store named Archive whose IPM root holds Archive 2023, which in turn holds Q4.
            File.WriteAllText(archive, "<store guid='" + Guid.NewGuid() + "' name='Archive'><folder id='1' name='Root'><folder id='2' name='Top' ipmRoot='true'>" +
                "<folder id='3' name='Archive 2023' class='IPF.Note'>" + Item(10, "IPM.Note", "Year", 1) +
                "<folder id='4' name='Q4' class='IPF.Note'>" + Item(11, "IPM.Note", "Quarter", 1) + "</folder></folder></folder></folder></store>");
            manager.LoadStorage(archive, Skip());
            manager.OstConverter.DoConvert(worker, new DoWorkEventArgs(null), dest, ref created, 1, ref lastProgress, false);
            manager.OstConverter.Close();
            // The output is Archive.pst, and Archive 2023 keeps its own item and its subfolder Q4
            // under the IPM root.
            StoreFolder year = Store.Open(Path.Combine(dest, "Archive.pst")).IpmRoot.Folders.Single(f => f.Name == "Archive 2023");
            Assert.Equal("Year", year.Items.Single().Get(PropTags.PR_SUBJECT));
            Assert.Equal("Quarter", year.Folders.Single(f => f.Name == "Q4").Items.Single().Get(PropTags.PR_SUBJECT));
        }
    }
}
