using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Net;
using System.Windows.Forms;

namespace JaldaRel.CredentialsUI
{
    /// <summary>
    /// Asks the user for a user name and password. Each ShowDialog builds a new window, so the
    /// dialog can be shown again from any thread. Credentials confirmed with ConfirmCredentials
    /// are kept for Target while the program runs, when UseApplicationInstanceCredentialCache is
    /// set, and fill the window the next time it is shown.
    /// </summary>
    public class CredentialDialog : Component
    {
        private static readonly Dictionary<string, NetworkCredential> applicationInstanceCredentialCache = new Dictionary<string, NetworkCredential>();

        private NetworkCredential credential;

        public string Content { get; set; }

        public string MainInstruction { get; set; }

        public string Target { get; set; }

        public bool IsSaveChecked { get; set; }

        public bool ShowSaveCheckBox { get; set; }

        public bool UseApplicationInstanceCredentialCache { get; set; }

        /// <summary>
        /// OK keeps the entered user name and password for GetParsedNetworkCredential and the state
        /// of the save check box in IsSaveChecked. Cancel leaves both as they were.
        /// </summary>
        public DialogResult ShowDialog()
        {
            NetworkCredential cached = null;
            if (UseApplicationInstanceCredentialCache)
            {
                lock (applicationInstanceCredentialCache)
                {
                    applicationInstanceCredentialCache.TryGetValue(Target, out cached);
                }
            }

            using (Form form = new Form())
            {
                Label mainInstruction = new Label { Text = MainInstruction, Font = new Font(SystemFonts.MessageBoxFont.FontFamily, 11f), ForeColor = Color.Navy, AutoSize = true, MaximumSize = new Size(340, 0), Margin = new Padding(0, 0, 0, 8) };
                Label content = new Label { Text = Content, AutoSize = true, MaximumSize = new Size(340, 0), Margin = new Padding(0, 0, 0, 12) };
                Label userNameLabel = new Label { Text = "User name:", AutoSize = true };
                TextBox userName = new TextBox { Width = 340, Text = cached != null ? cached.UserName : string.Empty };
                Label passwordLabel = new Label { Text = "Password:", AutoSize = true };
                TextBox password = new TextBox { Width = 340, UseSystemPasswordChar = true, Text = cached != null ? cached.Password : string.Empty };
                CheckBox save = new CheckBox { Text = "Remember my credentials", AutoSize = true, Checked = IsSaveChecked, Visible = ShowSaveCheckBox };
                Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
                Button cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };

                FlowLayoutPanel buttons = new FlowLayoutPanel { FlowDirection = FlowDirection.RightToLeft, AutoSize = true, Dock = DockStyle.Fill, Margin = new Padding(0, 12, 0, 0) };
                buttons.Controls.Add(cancel);
                buttons.Controls.Add(ok);

                FlowLayoutPanel layout = new FlowLayoutPanel { FlowDirection = FlowDirection.TopDown, WrapContents = false, AutoSize = true, Padding = new Padding(12) };
                layout.Controls.AddRange(new Control[] { mainInstruction, content, userNameLabel, userName, passwordLabel, password, save, buttons });

                form.Text = Target;
                form.FormBorderStyle = FormBorderStyle.FixedDialog;
                form.MaximizeBox = false;
                form.MinimizeBox = false;
                form.ShowInTaskbar = true;
                form.StartPosition = FormStartPosition.CenterScreen;
                form.AutoSize = true;
                form.AutoSizeMode = AutoSizeMode.GrowAndShrink;
                form.AcceptButton = ok;
                form.CancelButton = cancel;
                form.Controls.Add(layout);
                form.Shown += (sender, e) => (userName.Text.Length == 0 ? userName : password).Focus();

                DialogResult result = form.ShowDialog();
                if (result == DialogResult.OK)
                {
                    credential = new NetworkCredential(userName.Text, password.Text);
                    IsSaveChecked = save.Checked;
                }
                return result;
            }
        }

        /// <summary>
        /// A user name written as DOMAIN\user is split into domain and user name; any other form,
        /// such as user@domain, is kept whole as the user name.
        /// </summary>
        public NetworkCredential GetParsedNetworkCredential()
        {
            string userName = credential.UserName;
            int separator = userName.IndexOf('\\');
            if (separator < 0)
            {
                return new NetworkCredential(userName, credential.Password);
            }
            return new NetworkCredential(userName.Substring(separator + 1), credential.Password, userName.Substring(0, separator));
        }

        /// <summary>
        /// Called after the credentials were accepted. True keeps them for Target in the
        /// application instance cache, false removes any kept for Target.
        /// </summary>
        public void ConfirmCredentials(bool confirm)
        {
            if (!UseApplicationInstanceCredentialCache)
            {
                return;
            }

            lock (applicationInstanceCredentialCache)
            {
                if (confirm)
                {
                    applicationInstanceCredentialCache[Target] = credential;
                }
                else
                {
                    applicationInstanceCredentialCache.Remove(Target);
                }
            }
        }
    }
}
