using System;
using System.Collections.Specialized;

namespace JaldaRel.OutlookFilters
{
    public class FTTasksFilter : FTFilter
    {
        /// <summary>
        /// With this overload, old-item exclusion stays false and the month count stays 0.
        /// </summary>
        public FTTasksFilter(bool excludePrivate, bool excludeCompleted, bool excludeCategories, StringCollection exludedCategories)
            : base(excludePrivate, excludeCategories, exludedCategories)
        {
            ExcludeCompleted = excludeCompleted;
        }

        public FTTasksFilter(bool excludePrivate, bool excludeOldItems, int excludedOldItemsMonthsCount, bool excludeCategories,
            StringCollection exludedCategories, bool excludeCompleted) 
            : base(excludePrivate, excludeCategories, exludedCategories)
        {
            ExcludeOldItems = excludeOldItems;
            ExcludedOldItemsMonthsCount = excludedOldItemsMonthsCount;
            ExcludeCompleted = excludeCompleted;
        }

        public bool ExcludeCompleted { get; private set; }
        public bool ExcludeOldItems { get; private set; }
        public int ExcludedOldItemsMonthsCount { get; private set; }

        public override string GetFilterHash()
        {
            return ConstructFilterHash(ConstructHashString());
        }

        /// <summary>
        /// The fingerprint is built from the private, completed, category and old-item settings. For
        /// example, true, true, false with old-item exclusion off gives "TrueTrueFalse".
        /// </summary>
        private string ConstructHashString()
        {
            string result = String.Empty;
            try
            {
                // ExcludeOldItems and ExcludedOldItemsMonthsCount are appended only while old-item
                // exclusion is on, so changing either of them changes the fingerprint.
                result = ExcludePrivate.ToString() + ExcludeCompleted.ToString() + ExcludeCategories.ToString();
                if (ExcludeOldItems)
                {
                    result = result + ExcludeOldItems.ToString() + ExcludedOldItemsMonthsCount.ToString();
                }
                // Category names are appended only while category exclusion is on. Their order in
                // the collection changes the fingerprint.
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
