/*
 * Wraps a Redemption RDO folder, passing name, ID and item-type reads straight through to it and
 * handing out child wrappers that are recorded in ChildObjects. Dispose runs the base cleanup
 * first, then fully releases the folder's COM reference and clears the field.
 */
namespace DallaNor
{
    public class VELTEVANFolder : BaseVELTEVANObj
    {
        public Redemption.IRDOFolder _currentObj;

        public VELTEVANFolder(Redemption.IRDOFolder folder)
        {
            _currentObj = folder;
        }

        /// <summary>
        /// Each read builds and registers a new wrapper, so repeated reads add more children.
        /// </summary>
        public VELTEVANFolders Folders { get => (VELTEVANFolders)ChildObjects.AddReturn(new VELTEVANFolders(_currentObj.Folders)); }
        public string EntryID { get => _currentObj.EntryID; }
        public object MAPIOBJECT { get => ChildObjects.AddReturn((object)_currentObj.MAPIOBJECT); }

        public string Name 
        {
            get => _currentObj.Name;
            set => _currentObj.Name = value; 
        }

        public int DefaultItemType { get => _currentObj.DefaultItemType; }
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
