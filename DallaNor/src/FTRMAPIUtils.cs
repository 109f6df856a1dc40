/*
 * Creates and owns its own MAPIUtils COM instance and forwards property reads and Cleanup to it;
 * Dispose calls Cleanup once more before releasing the instance.
 */
using System.Runtime.InteropServices;
using Redemption;

namespace DallaNor
{
    public class FTRMAPIUtils : BaseVELTEVANObj
    {
        private MAPIUtils _currentObj;

        public FTRMAPIUtils()
        {
            _currentObj = new MAPIUtilsClass();
        }

        public object HrGetOneProp(object MAPIProp, int PropTag)
        {
            // PropTag selects the property to read from MAPIProp, and the value comes back
            // untyped.
            return ((IMAPIUtils)_currentObj).HrGetOneProp(MAPIProp, PropTag);
        }

        public void Cleanup()
        {
            ((IMAPIUtils)_currentObj).Cleanup();
        }

        public override void Dispose()
        {
            base.Dispose();
            if (_currentObj != null) {
                ((IMAPIUtils)_currentObj).Cleanup();
                if (Marshal.IsComObject(_currentObj)) Marshal.FinalReleaseComObject(_currentObj);
                _currentObj = default(MAPIUtils);
            }
        }
    }
}
