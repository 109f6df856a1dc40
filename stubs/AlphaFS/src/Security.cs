// Stand-in for the AlphaFS library (Alphaleonis.Win32.Security). Windows privileges do not exist under
// Mono: enabling one does nothing, so a copy runs with the rights the process has.
using System;

namespace Alphaleonis.Win32.Security
{
    public class Privilege
    {
        public static readonly Privilege Backup = new Privilege("SeBackupPrivilege");
        public static readonly Privilege Restore = new Privilege("SeRestorePrivilege");

        private readonly string name;

        private Privilege(string name)
        {
            this.name = name;
        }

        public override string ToString()
        {
            return name;
        }
    }

    public sealed class PrivilegeEnabler : IDisposable
    {
        public PrivilegeEnabler(Privilege privilege, params Privilege[] privileges)
        {
        }

        public void Dispose()
        {
        }
    }
}
