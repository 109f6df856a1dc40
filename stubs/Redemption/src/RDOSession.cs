// Stand-in for the Redemption (Outlook MAPI) COM library: the session and the stores of its profile.
// The default profile's stores are the PST files listed, separated by ';', in the environment variable
// REDEMPTION_STUB_PSTS; the Outlook version is the one the registry names under
// HKEY_CLASSES_ROOT\Outlook.Application\CurVer, as an installed Outlook leaves it (PstTool setup writes it).
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Microsoft.Win32;

namespace Redemption
{
    public class RDOSession : IRDOSession
    {
        private readonly List<RDOStore> _stores = new List<RDOStore>();
        private bool _loggedOn;

        /// <summary>Logs on to the default profile; listed files that do not exist are left out.</summary>
        public void Logon(object ProfileName = null, object Password = null, object ShowDialog = null, object NewSession = null, object ParentWindowHandle = null, object NoMail = null)
        {
            lock (PstFile.Gate) {
                _stores.Clear();
                string list = Environment.GetEnvironmentVariable(Interop.Redemption.StandInSettings.ProfileVariable) ?? "";
                foreach (string path in list.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries).Select(p => p.Trim())) {
                    if (File.Exists(path)) _stores.Add(new RDOPstStore(this, PstFile.Get(path, false, null)));
                }
                _loggedOn = true;
            }
        }

        /// <summary>Logs on to a profile that holds only the given PST, which is created when missing.</summary>
        public RDOStore LogonPstStore(string Path, object Format = null, object DisplayName = null, object Password = null, object Encryption = null)
        {
            lock (PstFile.Gate) {
                _stores.Clear();
                _loggedOn = true;
                return Stores.AddPSTStore(Path, Format, DisplayName);
            }
        }

        public void Logoff()
        {
            lock (PstFile.Gate) {
                _stores.Clear();
                _loggedOn = false;
            }
        }

        public bool LoggedOn
        {
            get { return _loggedOn; }
        }

        public RDOStores Stores
        {
            get { return new RDOStores(this, _stores); }
        }

        /// <summary>"16.0.0.0" for Outlook.Application.16; fails when no Outlook is registered.</summary>
        public string OutlookVersion
        {
            get
            {
                using (RegistryKey key = Registry.ClassesRoot.OpenSubKey(@"Outlook.Application\CurVer")) {
                    string progId = key == null ? null : key.GetValue("") as string;
                    if (string.IsNullOrEmpty(progId)) throw HR.Error("Outlook is not installed", HR.MAPI_E_NOT_FOUND);
                    return progId.Substring(progId.LastIndexOf('.') + 1) + ".0.0.0";
                }
            }
        }
    }

    public class RDOSessionClass : RDOSession
    {
    }

    public class RDOStores : iRDOStores, IEnumerable
    {
        private readonly RDOSession _session;
        private readonly List<RDOStore> _stores;

        internal RDOStores(RDOSession session, List<RDOStore> stores)
        {
            _session = session;
            _stores = stores;
        }

        public int Count
        {
            get { lock (PstFile.Gate) return _stores.Count; }
        }

        /// <summary>A store by 1-based position or by name.</summary>
        public RDOStore this[object Index]
        {
            get
            {
                lock (PstFile.Gate) {
                    RDOStore store = Index is string
                        ? _stores.FirstOrDefault(s => string.Equals(s.Name, (string)Index, StringComparison.OrdinalIgnoreCase))
                        : _stores.ElementAtOrDefault(Convert.ToInt32(Index) - 1);
                    if (store == null) throw HR.Error("MAPI_E_NOT_FOUND: no store " + Index, HR.MAPI_E_NOT_FOUND);
                    return store;
                }
            }
        }

        public IEnumerator GetEnumerator()
        {
            lock (PstFile.Gate) return _stores.ToList().GetEnumerator();
        }

        /// <summary>Adds a PST file to the session's stores, creating the file when missing.</summary>
        public RDOStore AddPSTStore(string Path, object Format = null, object DisplayName = null)
        {
            lock (PstFile.Gate) {
                PstFile pst = PstFile.Get(Path, true, DisplayName as string);
                RDOStore store = _stores.FirstOrDefault(s => s.Pst == pst);
                if (store == null) {
                    store = new RDOPstStore(_session, pst);
                    _stores.Add(store);
                }
                return store;
            }
        }

        /// <summary>A PST store wraps no other store, so it is its own unwrapped store.</summary>
        public RDOStore UnwrapStore(RDOStore Store)
        {
            return Store;
        }
    }
}
