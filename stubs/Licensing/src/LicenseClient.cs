// Stand-in for the outside licensing service (its client SDK) that ProductLicensing fronts.
// It always refuses: the SDK starts, the licence state is never Activated, activation and
// deactivation fail and no trial is ever active. No key, setting, date or class passes it.
// Help, problem report, update check and About only say what the service would have shown.
using System;
using System.IO;
using System.Windows.Forms;

namespace Licensing
{
    public enum LicenseState
    {
        NotActivated = 0,
        Activated = 1
    }

    public enum LicenseResult
    {
        Success = 0,
        KeyNotPresent = 1,
        RegistrationFailed = 2
    }

    public class LicenseClient
    {
        private const string Caption = "Licensing service (stand-in)";
        private readonly string _product;
        private readonly string _logFileName;

        public LicenseClient(string productPath, IntPtr icon, IntPtr logoBitmap, IntPtr aboutBitmap, bool logging, string logFileName)
        {
            _product = Path.GetFileNameWithoutExtension(productPath);
            _logFileName = logFileName;
        }

        public bool Initiated => true;

        public LicenseState State => LicenseState.NotActivated;

        public bool PerUser => true;

        public LicenseResult Activate(string code) =>
            string.IsNullOrEmpty(code) ? LicenseResult.KeyNotPresent : LicenseResult.RegistrationFailed;

        public LicenseResult Deactivate() => LicenseResult.RegistrationFailed;

        public static bool IsTrialActive(string registryKey, int days) => false;

        public void ShowHelp(string topic) =>
            Show(topic == null ? $"The help of {_product} would open here." : $"The help topic \"{topic}\" of {_product} would open here.");

        public void ReportProblem() =>
            Show($"The problem report form of {_product} would open here, with the log file \"{_logFileName}\" attached.");

        public void CheckForUpdates() => Show($"The update check of {_product} would run here.");

        public void ShowAbout() => Show($"About {_product}: not activated. The licensing service is not available here.");

        private static void Show(string text) => MessageBox.Show(text, Caption, MessageBoxButtons.OK, MessageBoxIcon.Information);
    }
}
