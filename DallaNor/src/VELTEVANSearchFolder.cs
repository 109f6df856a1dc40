/*
 * Narrows the folder wrapper to a search folder and keeps a second, IRDOSearchFolder-typed
 * reference to the same object. Dispose lets the base release first, then releases this reference.
 */
namespace DallaNor
{
    public class VELTEVANSearchFolder : VELTEVANFolder
    {

        private Redemption.IRDOSearchFolder _currentObj ;
        public VELTEVANSearchFolder(Redemption.IRDOSearchFolder folder) : base(folder)
        {
            _currentObj = folder;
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
