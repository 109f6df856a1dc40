/*
 * Turns journal filter settings into a fingerprint. The private, old-item, month-count and
 * category flags are concatenated with the excluded category names, and the base class hashes the
 * result with MD5 to give hex text that matches for equal settings.
 */
using System;
using System.Collections.Specialized;

namespace JaldaRel.OutlookFilters
{
    public class FTJournalFilter : FTFilter
    {
        public FTJournalFilter(bool excludePrivate, bool excludeOldItems, int excludedOldItemsMonthsCount, 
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
                // Private false, old items true, 3 months, categories false gives
                // "FalseTrue3False". Names are skipped here because category exclusion is off. An
                // exception leaves whatever text was built before it.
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
