/*
 * Holds one set of sync counters, used both for the overall totals and for each store, with every
 * counter starting at zero.
 */
namespace JaldaRel.Stats
{
    public class StatItem
    {
        public int TotalFoldersCount;
        public int TotalItemsFoundCount;
        public int NewItemsCount;
        public int DeletedItemsCount;
        public int ChangedItemsCount;
        public int ErrItemsCount;
        public int TotalCustomFormsCount;
        
        /// <summary>
        /// Sums new, deleted and changed items, so 3 new, 1 deleted and 2 changed give 6; errors
        /// and found-only items are left out.
        /// </summary>
        public int TotalItemsCount
        {
            get
            {
                return this.NewItemsCount + this.DeletedItemsCount + this.ChangedItemsCount;
            }
        }
        
        public StatItem()
        {
            this.TotalFoldersCount = 0;
            this.NewItemsCount = 0;
            this.DeletedItemsCount = 0;
            this.ChangedItemsCount = 0;
            this.ErrItemsCount = 0;
            this.TotalItemsFoundCount = 0;
            this.TotalCustomFormsCount = 0;
        }
    }
}
