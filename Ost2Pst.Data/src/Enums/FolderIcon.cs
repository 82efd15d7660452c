/*
 * Each member has an explicit value from 0 to 16, so a stored number maps to the same icon even if
 * members are reordered.
 */
namespace Ost2Pst.Data.Enums
{
    public enum FolderIcon
    {
        Home = 0,
        Calendar = 1,
        Contacts = 2,
        DeletedItems = 3,
        Drafts = 4,
        Inbox = 5,
        Journal = 6,
        JunkEmail = 7,
        Notes = 8,
        NotesSticky = 9,
        Outbox = 10,
        RSSFeed = 11,
        SentItems = 12,
        Tasks = 13,
        Empty = 14,
        Report = 15,
        Folder = 16
    }
}
