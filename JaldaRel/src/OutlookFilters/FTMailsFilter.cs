namespace JaldaRel.OutlookFilters
{
    /// <summary>
    /// Filter of mail folders: the date is the delivery time.
    /// </summary>
    public class FTMailsFilter : FTFilter
    {
        public FTMailsFilter(bool ignorePrivateItems, bool useDateFilter, int months, bool useExtraFilter, object extraFilterValue)
            : base(ignorePrivateItems, useDateFilter, months, useExtraFilter, extraFilterValue)
        {
        }

        internal override int DateTag => PrMessageDeliveryTime;
    }
}
