/*
 * Wraps an IRDOStore and exposes its Name (readable and writable), its EntryID and its owning
 * session; the Exchange store wrappers build on it.
 */
using System.Runtime.InteropServices;
using Redemption;

namespace DallaNor
{
    public class VELTEVANStore : BaseVELTEVANObj
    {
        public IRDOStore _currentObj;

        public VELTEVANStore(IRDOStore store)
        {
            _currentObj = store;
        }

        public VELTEVANSession Session
        {
            get
            {
                // Each read returns a new session wrapper that is not recorded in ChildObjects, so
                // the caller must dispose it. Because that wrapper holds its own runtime wrapper,
                // disposing it does not release the store's session.
                return new VELTEVANSession((IRDOSession)_currentObj.Session);
            }
        }

        public string Name
        {
            get
            {
                return _currentObj.Name;
            }
            set
            {
                _currentObj.Name = value;
            }
        }

        public string EntryID
        {
            get
            {
                return _currentObj.EntryID;
            }
        }

        public override void Dispose()
        {
            base.Dispose();
            if (_currentObj != null) {
                if (Marshal.IsComObject(_currentObj)) Marshal.FinalReleaseComObject(_currentObj);
                _currentObj = default(IRDOStore);
            }
        }
    }
}
