using System;
using System.Collections.Generic;

namespace JaldaRel.Helpers
{
    /// <summary>
    /// Makes a name distinct from a list of names already in use.
    /// </summary>
    public static class NameHelper
    {
        /// <summary>
        /// Returns the name unchanged when no existing name equals it (ignoring case). Otherwise
        /// an index is appended, "Name (1)", "Name (2)" and so on, the first that is free.
        /// </summary>
        public static string GetIndexedName(string name, List<string> existingNames)
        {
            string indexedName = name;
            int index = 0;
            while (existingNames.Exists(x => string.Equals(x, indexedName, StringComparison.InvariantCultureIgnoreCase)))
            {
                index++;
                indexedName = string.Format("{0} ({1})", name, index);
            }
            return indexedName;
        }
    }
}
