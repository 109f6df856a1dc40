/*
 * Extends the store wrapper with the Exchange ServerDN, read from the IRDOExchangeStore that is
 * also passed on to VELTEVANStore.
 */
using System.Runtime.InteropServices;
using Redemption;

namespace DallaNor
{
    public class VELTEVANExchangeStore : VELTEVANStore
    {
        private IRDOExchangeStore _currentObj;

        public VELTEVANExchangeStore(IRDOExchangeStore store) : base(store)
        {
            _currentObj = store;
        }

        public string ServerDN
        {
            get
            {
                return _currentObj.ServerDN;
            }
        }

        public override void Dispose()
        {
            // The base disposal runs first, so VELTEVANStore releases its field before this one is
            // released and set to null.
            base.Dispose();
            if (_currentObj != null) {
                if (Marshal.IsComObject(_currentObj)) Marshal.FinalReleaseComObject(_currentObj);
                _currentObj = default(IRDOExchangeStore);
            }
        }
    }
}
