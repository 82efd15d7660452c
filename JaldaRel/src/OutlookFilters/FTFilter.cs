using System;
using System.Globalization;
using JaldaRel.Helpers;

namespace JaldaRel.OutlookFilters
{
    /// <summary>
    /// The item filter of one folder type: it leaves out private items (when asked) and, with the date
    /// filter on, items whose filter date lies more than the given number of months back.
    /// <see cref="JaldaRel.Helpers.FTOutlookProvider.ApplyFilter"/> turns it into a table restriction.
    /// </summary>
    public abstract class FTFilter
    {
        /// <summary>
        /// The property set of the named appointment properties.
        /// </summary>
        internal const string AppointmentPropertySet = "{00062002-0000-0000-C000-000000000046}";

        /// <summary>
        /// The property set of the named journal properties.
        /// </summary>
        internal const string JournalPropertySet = "{0006200A-0000-0000-C000-000000000046}";

        /// <summary>
        /// PR_LAST_MODIFICATION_TIME.
        /// </summary>
        internal const int PrLastModificationTime = 0x30080040;

        /// <summary>
        /// PR_MESSAGE_DELIVERY_TIME.
        /// </summary>
        internal const int PrMessageDeliveryTime = 0x0E060040;

        /// <param name="ignorePrivateItems">True leaves out private items (the negated SyncPrivateItems setting).</param>
        /// <param name="useDateFilter">True turns the date filter on.</param>
        /// <param name="months">How many months back the date filter reaches.</param>
        /// <param name="useExtraFilter">No caller turns it on; it only takes part in the filter hash.</param>
        /// <param name="extraFilterValue">No caller sets it; it only takes part in the filter hash.</param>
        protected FTFilter(bool ignorePrivateItems, bool useDateFilter, int months, bool useExtraFilter, object extraFilterValue)
        {
            IgnorePrivateItems = ignorePrivateItems;
            UseDateFilter = useDateFilter;
            Months = months;
            UseExtraFilter = useExtraFilter;
            ExtraFilterValue = extraFilterValue;
        }

        internal bool IgnorePrivateItems { get; }

        internal bool UseDateFilter { get; }

        internal int Months { get; }

        internal bool UseExtraFilter { get; }

        internal object ExtraFilterValue { get; }

        /// <summary>
        /// Named property (set, id) that holds the date the filter compares, or null where
        /// <see cref="DateTag"/> is a plain property tag.
        /// </summary>
        internal virtual Tuple<string, int> NamedDate => null;

        /// <summary>
        /// Property tag of the date the filter compares when it is not a named property; 0 for none.
        /// </summary>
        internal virtual int DateTag => 0;

        /// <summary>
        /// The oldest date an item may have to pass the date filter, counted from now.
        /// </summary>
        internal DateTime OldestDate => DateTime.Now.AddMonths(-Months);

        /// <summary>
        /// A hex SHA-256 over the filter's type and settings: equal settings give equal hashes, any other
        /// setting another one. The date the filter reaches back to is not part of it.
        /// </summary>
        public string GetFilterHash()
        {
            string settings = string.Join("|", GetType().Name, IgnorePrivateItems, UseDateFilter,
                Months.ToString(CultureInfo.InvariantCulture), UseExtraFilter, Convert.ToString(ExtraFilterValue, CultureInfo.InvariantCulture), ExtraSettings());
            return FTEncryption.Sha256Hex(settings);
        }

        /// <summary>
        /// Settings of a derived filter that take part in the hash.
        /// </summary>
        protected virtual string ExtraSettings() => string.Empty;
    }
}
