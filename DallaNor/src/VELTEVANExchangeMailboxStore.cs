/*
 * Adds the mailbox properties OstPath, ServerName and ServerVersion to the Exchange store wrapper,
 * reading each one directly from the wrapped IRDOExchangeMailboxStore.
 */
using System.Runtime.InteropServices;
using Redemption;

namespace DallaNor
{
    public class VELTEVANExchangeMailboxStore : VELTEVANExchangeStore
    {
        private IRDOExchangeMailboxStore _currentObj;

        public VELTEVANExchangeMailboxStore(IRDOExchangeMailboxStore store) : base(store)
        {
            // The same store also reaches VELTEVANStore and VELTEVANExchangeStore through the base
            // constructors, so all three fields point to one object.
            _currentObj = store;
        }

        public string OstPath
        {
            get
            {
                return _currentObj.OstPath;
            }
        }

        public string ServerName
        {
            get
            {
                return _currentObj.ServerName;
            }
        }

        public string ServerVersion
        {
            get
            {
                return _currentObj.ServerVersion;
            }
        }

        public override void Dispose()
        {
            // The children and the base-class fields are handled first, and only then does this
            // class release and clear its own field.
            base.Dispose();
            if (_currentObj != null) {
                if (Marshal.IsComObject(_currentObj)) Marshal.FinalReleaseComObject(_currentObj);
                _currentObj = default(IRDOExchangeMailboxStore);
            }
        }
    }
}
