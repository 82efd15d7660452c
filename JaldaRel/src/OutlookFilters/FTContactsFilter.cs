namespace JaldaRel.OutlookFilters
{
    /// <summary>
    /// Filter of contact folders: private items only, contacts have no date filter.
    /// </summary>
    public class FTContactsFilter : FTFilter
    {
        public FTContactsFilter(bool ignorePrivateItems, bool useExtraFilter, object extraFilterValue)
            : base(ignorePrivateItems, false, 0, useExtraFilter, extraFilterValue)
        {
        }
    }
}
