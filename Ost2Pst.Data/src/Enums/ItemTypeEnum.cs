/*
 * Lists item kinds, each with a Description that ItemType.ToString prefixes with "IPF."; for
 * example, RssFeed becomes "IPF.Note.OutlookHomepage" and Task becomes "IPF.Task".
 */
using System.ComponentModel;

namespace Ost2Pst.Data.Enums
{
    public enum ItemTypeEnum
    {
        [Description("Note")]
        Note = 0,
        [Description("Contact")]
        Contact = 1,
        [Description("StickyNote")]
        StickyNote = 2,
        [Description("Journal")]
        Journal = 3,
        [Description("Appointment")]
        Appointment = 4,
        [Description("Task")]
        Task = 5,
        [Description("Note.OutlookHomepage")]
        RssFeed = 6,
        [Description("Meeting")]
        Meeting = 7,
        [Description("Report")]
        Report = 8
    }
}
