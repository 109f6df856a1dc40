/*
 * Wraps the RDOStores collection. Indexing and UnwrapStore each build a new VELTEVANStore recorded
 * in ChildObjects, so disposing the collection also disposes every store it handed out.
 */
using System.Runtime.InteropServices;
using Redemption;

namespace DallaNor
{
    public class VELTEVANStores : BaseVELTEVANObj
    {
        private RDOStores _currentObj;

        public VELTEVANStores(RDOStores stores)
        {
            _currentObj = stores;
        }

        public VELTEVANStore this[object Index]
        {
            get
            {
                // Index is passed through untyped, and every access makes a new wrapper and list
                // entry, even for the same index.
                return (VELTEVANStore)ListExtension.AddReturn(ChildObjects, new VELTEVANStore(((iRDOStores)_currentObj)[Index]));
            }
        }

        public int Count
        {
            get
            {
                return ((iRDOStores)_currentObj).Count;
            }
        }

        public VELTEVANStore UnwrapStore(VELTEVANStore Store)
        {
            // Takes the raw object from the given wrapper and casts it to RDOStore. The result is
            // a separate wrapper owned by this collection, while the argument stays with its
            // caller.
            return (VELTEVANStore)ListExtension.AddReturn(ChildObjects, new VELTEVANStore(((iRDOStores)_currentObj).UnwrapStore((RDOStore)Store._currentObj)));
        }

        public override void Dispose()
        {
            base.Dispose();
            if (_currentObj != null) {
                if (Marshal.IsComObject(_currentObj)) Marshal.FinalReleaseComObject(_currentObj);
                _currentObj = default(RDOStores);
            }
        }
    }
}
