/*
 * Extends the folder wrapper with RDOFolder2 members: public-folder favorites, emptying, activity
 * ranges, default-folder setting and recursive child listing. This class and its base each keep a
 * reference to the same underlying folder, one typed for each interface. Returned folders and
 * folder collections are wrapped and recorded in ChildObjects, while the activity items are
 * returned unwrapped.
 */
using System;

namespace DallaNor
{
    public class VELTEVANFolder2 : VELTEVANFolder
    {
        /// <summary>
        /// Hides the base's public field of the same name; both point at the one object given to
        /// the base constructor.
        /// </summary>
        private Redemption.IRDOFolder2 _currentObj;
        public VELTEVANFolder2(Redemption.IRDOFolder2 folder) : base(folder)
        {
            _currentObj = folder;
        }

        /// <summary>
        /// Reuses an existing wrapper's folder; the cast throws InvalidCastException when that
        /// folder does not implement IRDOFolder2.
        /// </summary>
        public VELTEVANFolder2(VELTEVANFolder folder) : base(folder._currentObj)
        {
            _currentObj = (Redemption.IRDOFolder2)folder._currentObj;
        }

        public bool CustomViewsOnly { get => _currentObj.CustomViewsOnly; set => _currentObj.CustomViewsOnly = value; }
        public string FolderPath { get => _currentObj.FolderPath; }
        public bool IsInPFFavorites { get => _currentObj.IsInPFFavorites; }

        public Redemption.rdoShowItemCount ShowItemCount 
        {
            get => _currentObj.ShowItemCount;
            set => _currentObj.ShowItemCount = value;
        }

        public void AddToPFFavorites()
        {
            _currentObj.AddToPFFavorites();
        }

        public void EmptyFolder(object DeleteHiddenMessages)
        {
            _currentObj.EmptyFolder(DeleteHiddenMessages);
        }

        public VELTEVANFolder2 FindPFFavoritesCopy()
        {
            // The result is cast to IRDOFolder2 before it is wrapped, so a result without that
            // interface throws.
            return (VELTEVANFolder2)ChildObjects.AddReturn(new VELTEVANFolder2((Redemption.IRDOFolder2)_currentObj.FindPFFavoritesCopy()));
        }

        public Redemption.RDOItems GetActivitiesForTimeRange(DateTime StartTime, DateTime EndTime, bool SortAscending)
        {
            return _currentObj.GetActivitiesForTimeRange(StartTime, EndTime, SortAscending);
        }

        public VELTEVANFolders GetAllChildFolders()
        {
            return (VELTEVANFolders)ChildObjects.AddReturn(new VELTEVANFolders(_currentObj.GetAllChildFolders()));
        }

        public void RemoveFromPFFavorites()
        {
            _currentObj.RemoveFromPFFavorites();
        }

        public void SetAsDefaultFolder(int FolderType)
        {
            _currentObj.SetAsDefaultFolder(FolderType);
        }

        public override void Dispose()
        {
            base.Dispose();
            if (_currentObj != null)
            {
                if (System.Runtime.InteropServices.Marshal.IsComObject(_currentObj)) System.Runtime.InteropServices.Marshal.FinalReleaseComObject(_currentObj);
                _currentObj = null;
            }
        }
    }
}
