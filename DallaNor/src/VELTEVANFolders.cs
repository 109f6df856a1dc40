/*
 * Wraps a Redemption folder collection so that each folder it yields comes back as a
 * VELTEVANFolder or VELTEVANSearchFolder recorded in ChildObjects. Cursor calls walk the
 * collection one folder at a time: GetFirst then GetNext, or GetLast then GetPrevious. The indexer
 * and Add create a fresh wrapper on every call. Dispose runs the base cleanup, then fully releases
 * the collection's COM reference.
 */
using System;
using System.Collections.Generic;
using System.Collections;

namespace DallaNor
{
    public class VELTEVANFolders : BaseVELTEVANObj
    {

        private Redemption.IRDOFolders _currentObj;

        public VELTEVANFolders(Redemption.IRDOFolders folders)
        {
            _currentObj = folders;
        }

        public VELTEVANFolder Add(string Name, object Type)
        {
            return (VELTEVANFolder)ChildObjects.AddReturn(new VELTEVANFolder(_currentObj.Add(Name, Type)));
        }

        public VELTEVANFolder GetFirst()
        {
            var first = _currentObj.GetFirst();
            // A null from the collection marks the end and is returned as null instead of being
            // wrapped, so a loop from GetFirst through GetNext can stop on null.
            return first == null ? null : (VELTEVANFolder)ChildObjects.AddReturn(new VELTEVANFolder(first));
        }

        public VELTEVANFolder GetLast()
        {
            return (VELTEVANFolder)ChildObjects.AddReturn(new VELTEVANFolder(_currentObj.GetLast()));
        }

        public VELTEVANFolder GetNext()
        {
            var next = _currentObj.GetNext();
            return next == null ? null : (VELTEVANFolder)ChildObjects.AddReturn(new VELTEVANFolder(next));
        }

        public VELTEVANFolder GetPrevious()
        {
            return (VELTEVANFolder)ChildObjects.AddReturn(new VELTEVANFolder(_currentObj.GetPrevious()));
        }

        public void Remove(int Index)
        {
            _currentObj.Remove(Index);
        }

        /// <summary>
        /// Hands back the collection's own enumerator, so foreach yields raw RDO folders that are
        /// neither wrapped nor recorded.
        /// </summary>
        public IEnumerator GetEnumerator()
        {
            return _currentObj.GetEnumerator();
        }

        public VELTEVANSearchFolder AddSearchFolder(string Name, object Type)
        {
            return (VELTEVANSearchFolder)ChildObjects.AddReturn(new VELTEVANSearchFolder(_currentObj.AddSearchFolder(Name, Type)));
        }

        public int Count { get => _currentObj.Count; }
        public object RawTable { get => _currentObj.RawTable; }
        public VELTEVANSession Session
        {
            get
            {
                // Unlike the other members, the new session wrapper is not added to ChildObjects.
                return new VELTEVANSession(_currentObj.Session);
            }
        }
        public VELTEVANFolder this[object Index] => (VELTEVANFolder)ChildObjects.AddReturn(new VELTEVANFolder(_currentObj[Index]));
        public FTRMAPITable MAPITable { get => (FTRMAPITable)ChildObjects.AddReturn(new FTRMAPITable(_currentObj.MAPITable)); }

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
