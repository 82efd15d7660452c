using System;

namespace JaldaRel.OutlookFilters
{
    /// <summary>
    /// Filter of journal folders: the date is the named journal property 0x8706 (the start of the entry).
    /// </summary>
    public class FTJournalFilter : FTFilter
    {
        public FTJournalFilter(bool ignorePrivateItems, bool useDateFilter, int months, bool useExtraFilter, object extraFilterValue)
            : base(ignorePrivateItems, useDateFilter, months, useExtraFilter, extraFilterValue)
        {
        }

        internal override Tuple<string, int> NamedDate => Tuple.Create(JournalPropertySet, 0x8706);
    }
}
