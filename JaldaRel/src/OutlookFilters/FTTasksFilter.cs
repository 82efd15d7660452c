namespace JaldaRel.OutlookFilters
{
    /// <summary>
    /// Filter of task folders: the date is the last modification time.
    /// </summary>
    public class FTTasksFilter : FTFilter
    {
        /// <param name="extraTaskOption">No caller turns it on; it only takes part in the filter hash.</param>
        public FTTasksFilter(bool ignorePrivateItems, bool useDateFilter, int months, bool useExtraFilter, object extraFilterValue, bool extraTaskOption)
            : base(ignorePrivateItems, useDateFilter, months, useExtraFilter, extraFilterValue)
        {
            ExtraTaskOption = extraTaskOption;
        }

        internal bool ExtraTaskOption { get; }

        internal override int DateTag => PrLastModificationTime;

        protected override string ExtraSettings() => ExtraTaskOption.ToString();
    }
}
