/*
 * Turns appointment filter settings into a fingerprint. The private, old-item, month-count and
 * category settings plus the excluded category names are joined into one string, and the base
 * class hashes that string with MD5 into hex text, so filters with equal settings give equal
 * fingerprints.
 */
using System;
using System.Collections.Specialized;

namespace JaldaRel.OutlookFilters
{
    public class FTAppointmentsFilter : FTFilter
    {
        public FTAppointmentsFilter(bool excludePrivate, bool excludeOldItems, int excludedOldItemsMonthsCount, 
            bool excludeCategories, StringCollection exludedCategories)
            : base(excludePrivate, excludeCategories, exludedCategories)
        {
            ExcludeOldItems = excludeOldItems;
            ExcludedOldItemsMonthsCount = excludedOldItemsMonthsCount;
        }

        public bool ExcludeOldItems { get; private set; }
        public int ExcludedOldItemsMonthsCount { get; private set; }
        public override string GetFilterHash()
        {
            return ConstructFilterHash(ConstructHashString());
        }

        private string ConstructHashString()
        {
            string result = String.Empty;
            try
            {
                // With private true, old items true, 6 months, categories true and names "A" and
                // "B", the string becomes "TrueTrue6TrueAB". If anything throws, the text built so
                // far is returned.
                result = ExcludePrivate.ToString() + ExcludeOldItems.ToString() + ExcludedOldItemsMonthsCount + ExcludeCategories.ToString();
                if (ExcludeCategories && ExcludedCategories.Count > 0)
                {
                    foreach (string v in ExcludedCategories)
                    {
                        result = result + v;
                    }
                }
            }
            catch
            {
            }
            return result;
        }
    }
}
