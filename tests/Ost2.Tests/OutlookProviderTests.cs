/*
 * Tests the Outlook filter provider against PST stores made in a fresh temp folder. Items get a
 * subject, a date under a chosen tag and a sensitivity. A MAPI table restricted by
 * FTOutlookProvider.ApplyFilter is then read back as sorted subjects. A second test checks that
 * GetFolderHash depends on the filter text and on the folder's current items.
 */
using System;
using System.Collections.Generic;
using System.IO;
using JaldaRel.Helpers;
using JaldaRel.OutlookFilters;
using Redemption;
using Xunit;

namespace Ost2.Tests
{
    public class OutlookProviderTests
    {
        /// <summary>
        /// These are MAPI property tags: the low word is the property type (Unicode string, 32-bit
        /// integer, system time), and the high word is the property id.
        /// </summary>
        private const int PrSubject = 0x0037001F;
        private const int PrSensitivity = 0x00360003;
        private const int PrDeliveryTime = 0x0E060040;

        private static RDOPstStore NewStore()
        {
            // A fresh directory per call keeps each test's PST apart.
            string dir = Path.Combine(Path.GetTempPath(), "ost2-provider-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return new RDOSession().LogonPstStore(Path.Combine(dir, "source.pst"), null, "Source");
        }

        private static RDOMail AddItem(RDOFolder folder, string subject, int dateTag, DateTime date, int sensitivity = 0)
        {
            RDOMail item = folder.Items.Add();
            item.Subject = subject;
            // The date tag is a parameter so the same helper can set a mail delivery time or a
            // calendar end date.
            item.Fields[dateTag] = date;
            item.Fields[PrSensitivity] = sensitivity;
            item.Save();
            return item;
        }

        private static List<string> Subjects(RDOFolder folder, FTFilter filter)
        {
            MAPITable table = folder.Items.MAPITable;
            FTOutlookProvider.ApplyFilter(table.Filter, folder, filter);
            table.Columns = new[] { PrSubject };
            table.GoToFirst();
            List<string> subjects = new List<string>();
            object row;
            // GetRow returns null after the last row, and each row is an array holding only the
            // subject column.
            while ((row = table.GetRow()) != null)
            {
                subjects.Add((string)((Array)row).GetValue(0));
            }
            // Sorting makes the result independent of table order.
            subjects.Sort();
            return subjects;
        }

        [Fact]
        public void AppointmentsFilterComparesTheNamedEndDate()
        {
            RDOFolder calendar = NewStore().IPMRootFolder.Folders.Add("Calendar", rdoDefaultFolders.olFolderCalendar);
            // Resolves the named property to a tag and ORs in type 0x40 (system time) so a date
            // can be written under it.
            int endTag = calendar.GetIDsFromNames("{00062002-0000-0000-C000-000000000046}", 0x8236) | 0x40;
            AddItem(calendar, "next week", endTag, DateTime.Now.AddDays(7));
            AddItem(calendar, "last year", endTag, DateTime.Now.AddMonths(-12));

            // Only the item a week ahead should pass; the one a year back is excluded.
            Assert.Equal(new[] { "next week" }, Subjects(calendar, new FTAppointmentsFilter(false, true, 2, false, null)));
        }

        [Fact]
        public void FolderHashChangesWithItemsAndFilterOnly()
        {
            RDOFolder folder = NewStore().IPMRootFolder.Folders.Add("Mail");
            RDOMail first = AddItem(folder, "first", PrDeliveryTime, DateTime.Now);
            string hash = FTOutlookProvider.GetFolderHash(folder, "filter");

            Assert.Equal(hash, FTOutlookProvider.GetFolderHash(folder, "filter"));
            Assert.NotEqual(hash, FTOutlookProvider.GetFolderHash(folder, "other filter"));

            first.UnRead = true;
            first.Save();
            string changed = FTOutlookProvider.GetFolderHash(folder, "filter");
            Assert.NotEqual(hash, changed);

            RDOMail second = AddItem(folder, "second", PrDeliveryTime, DateTime.Now);
            string added = FTOutlookProvider.GetFolderHash(folder, "filter");
            Assert.NotEqual(changed, added);

            second.Delete();
            // Deleting the added item restores the earlier hash, so the hash reflects the current
            // item set rather than a history of changes.
            Assert.Equal(changed, FTOutlookProvider.GetFolderHash(folder, "filter"));
        }
    }
}
