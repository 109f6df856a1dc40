/*
 * Wraps a Redemption RDO session and forwards Logon and LoggedOn. It hands out the store
 * collection as a VELTEVANStores wrapper recorded in ChildObjects, so that wrapper is disposed
 * along with the session.
 */
using System;
using System.Runtime.InteropServices;
using Redemption;

namespace DallaNor
{
    /// <summary>
    /// The parameterless constructor creates a new session; the other wraps an existing one through a
    /// runtime wrapper of its own, which Dispose fully releases without releasing the caller's.
    /// </summary>
    public class VELTEVANSession : BaseVELTEVANObj
    {
        public IRDOSession _currentObj;

        public VELTEVANSession()
        {
            _currentObj = new RDOSessionClass();
        }

        public VELTEVANSession(IRDOSession session)
        {
            // GetIUnknownForObject adds a reference to the pointer. The finally block gives that
            // reference back once GetUniqueObjectForIUnknown has built a separate wrapper that
            // holds its own reference.
            IntPtr unk = Marshal.GetIUnknownForObject(session);
            try {
                _currentObj = (IRDOSession)Marshal.GetUniqueObjectForIUnknown(unk);
            }
            finally {
                Marshal.Release(unk);
            }
        }

        public void Logon(object profileName, object password, object showDialog, object newSession, object parentWindowHandle, object noMail)
        {
            _currentObj.Logon(profileName, password, showDialog, newSession, parentWindowHandle, noMail);
        }

        public void Logoff()
        {
        }

        public bool LoggedOn
        {
            get
            {
                return _currentObj.LoggedOn;
            }
        }

        public VELTEVANStores Stores
        {
            get
            {
                // Every read creates and records a new wrapper, because AddReturn only skips an
                // instance already in the list; repeated reads keep growing ChildObjects until
                // Dispose.
                return (VELTEVANStores)ListExtension.AddReturn(ChildObjects, new VELTEVANStores(_currentObj.Stores));
            }
        }

        public override void Dispose()
        {
            base.Dispose();
            if (_currentObj != null) {
                try {
                } finally {
                    if (Marshal.IsComObject(_currentObj)) Marshal.FinalReleaseComObject(_currentObj);
                    _currentObj = default(IRDOSession);
                }
            }
        }
    }
}
