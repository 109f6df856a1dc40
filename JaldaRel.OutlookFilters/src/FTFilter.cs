/*
 * Holds the private and category settings shared by the item filters and turns a settings string
 * into an MD5 fingerprint written as lowercase hex. Subclasses build their own settings string and
 * pass it to ConstructFilterHash, while the base GetFilterHash returns an empty string.
 */
using System;
using System.Collections.Specialized;
using System.Security.Cryptography;
using System.Text;

namespace JaldaRel.OutlookFilters
{
    public class FTFilter
    {
        private StringCollection excludedCategories;

        protected FTFilter(bool excludePrivate, bool excludeCategories, StringCollection exludedCategories)
        {
            ExcludePrivate = excludePrivate;
            ExcludeCategories = excludeCategories;
            excludedCategories = exludedCategories;
        }

        public bool ExcludePrivate { get; private set; }
        public bool ExcludeCategories { get; private set; }
        public StringCollection ExcludedCategories
        {
            get
            {
                // A null collection from the constructor is replaced by an empty one on first
                // read, so callers can check Count without a null test.
                return excludedCategories ?? (excludedCategories = new StringCollection());
            }
        }

        public virtual string GetFilterHash()
        {
            return String.Empty;
        }

        protected static string ConstructFilterHash(string hash)
        {
            try
            {
                MD5 md5 = MD5.Create();
                byte[] m = md5.ComputeHash(Encoding.Default.GetBytes(hash));
                StringBuilder sb = new StringBuilder();
                for (int i = 0; i < m.Length; i++)
                {
                    // Each of the 16 digest bytes becomes two hex digits, giving a 32-character
                    // string. Any exception yields an empty string instead.
                    sb.Append(m[i].ToString("x2"));
                }
                md5.Clear();
                return sb.ToString();
            }
            catch
            {
                return String.Empty;
            }
        }
    }
}
