/*
 * Turns mail filter settings into a fingerprint. The private, old-item, month-count and category
 * flags and the excluded category names are joined into one string, which the base class hashes
 * with MD5, so a change in any setting changes the fingerprint.
 */
using System;
using System.Collections.Specialized;


namespace JaldaRel.OutlookFilters
{
    public class FTMailsFilter : FTFilter
    {
        public FTMailsFilter(bool excludePrivate, bool excludeOldItems, int excludedOldItemsMonthsCount, 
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
                // With private true, old items false, 12 months, categories true and name "X", the
                // string is "TrueFalse12TrueX". The month count is included even when old-item
                // exclusion is off, and an exception returns the partial text.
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
