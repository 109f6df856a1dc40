/*
 * Adds an item to a wrapper list unless it is already there, then returns the item unchanged; a
 * null list or a failed cast is silently swallowed.
 */
using System;
using System.Collections.Generic;

namespace DallaNor
{
    public static class ListExtension
    {
        public static object AddReturn(this List<BaseVELTEVANObj> list, object item)
        {
            try {
                if (!list.Contains((BaseVELTEVANObj)item)) {
                    list.Add((BaseVELTEVANObj)item);
                }
            }
            catch (Exception) {
            }
            return item;
        }
    }
}
