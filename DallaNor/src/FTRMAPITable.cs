/*
 * Wraps a Redemption MAPITable and forwards Sort and GoToFirst through the _IMAPITable interface.
 * Dispose first disposes any children, then fully releases the table's runtime-callable wrapper.
 */
using System.Runtime.InteropServices;
using Redemption;

namespace DallaNor
{
    public class FTRMAPITable : BaseVELTEVANObj
    {
        private MAPITable _currentObj;

        public FTRMAPITable(MAPITable mapiTable)
        {
            _currentObj = mapiTable;
        }

        public void Sort(object Property, object Descending)
        {
            ((_IMAPITable)_currentObj).Sort(Property, Descending);
        }

        public void GoToFirst()
        {
            ((_IMAPITable)_currentObj).GoToFirst();
        }

        public override void Dispose()
        {
            base.Dispose();
            if (_currentObj != null) {
                // FinalReleaseComObject drops every reference the wrapper holds, so no other
                // holder of this same MAPITable object can use it afterwards.
                if (Marshal.IsComObject(_currentObj)) Marshal.FinalReleaseComObject(_currentObj);
                _currentObj = default(MAPITable);
            }
        }
    }
}
