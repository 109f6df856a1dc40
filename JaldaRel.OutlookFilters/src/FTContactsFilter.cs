/*
 * Turns contact filter settings into a fingerprint by joining the private and category settings
 * with the excluded category names, then hashing that string through the base class.
 */
using System;
using System.Collections.Specialized;


namespace JaldaRel.OutlookFilters
{
    public class FTContactsFilter : FTFilter
    {
        public FTContactsFilter(bool excludePrivate, bool excludeCategories, StringCollection exludedCategories)
            : base(excludePrivate, excludeCategories, exludedCategories)
        {
        }

        public override string GetFilterHash()
        {
            return ConstructFilterHash(ConstructHashString());
        }

        private string ConstructHashString()
        {
            string result = String.Empty;
            try
            {
                result = ExcludePrivate.ToString() + ExcludeCategories.ToString();
                // Category names are appended only while category exclusion is on. For example,
                // private false and categories true with "Work" give "FalseTrueWork".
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
