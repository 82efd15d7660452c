/*
 * Holds the summary fields of one recovered item: Id, sender, subject, received time, size and
 * attachment flag.
 */
using System;

namespace Ost2Pst.Data.Classes
{
    public class RecoveredItem
    {
        public long Id { get; set; }

        public string From { get; set; }

        public string Subject { get; set; }

        public DateTime Received { get; set; }

        public int Size { get; set; }

        public bool HasAttachement { get; set; }
    }
}
