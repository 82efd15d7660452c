using System;

namespace JaldaRel.OutlookFilters
{
    /// <summary>
    /// Filter of calendar folders: the date is the named appointment property 0x8236 (the end of the
    /// appointment or of its recurrence).
    /// </summary>
    public class FTAppointmentsFilter : FTFilter
    {
        public FTAppointmentsFilter(bool ignorePrivateItems, bool useDateFilter, int months, bool useExtraFilter, object extraFilterValue)
            : base(ignorePrivateItems, useDateFilter, months, useExtraFilter, extraFilterValue)
        {
        }

        internal override Tuple<string, int> NamedDate => Tuple.Create(AppointmentPropertySet, 0x8236);
    }
}
