/*
 * Runs the settings editor as a single-instance Windows Forms application. A second launch opens
 * no new window. Instead OnStartupNextInstance runs in the existing instance, which restores the
 * main form if it is minimized and brings it to the front.
 */
using System.Windows.Forms;
using Microsoft.VisualBasic.ApplicationServices;
using JaldaRel.SettingsEditor;

namespace JaldaRel.Configurator
{
	class Program : WindowsFormsApplicationBase
	{
		[System.STAThread]
		static void Main()
		{
			Application.SetCompatibleTextRenderingDefault(false);
			var app = new Program();
			app.Run(new string[] {""});
		}

		public Program()
		{
			IsSingleInstance = true;
			EnableVisualStyles = true;
			MainForm = new FormSettingsEditor();
		}

		protected override void OnStartupNextInstance(StartupNextInstanceEventArgs eventArgs)
		{
			if (MainForm.WindowState == FormWindowState.Minimized)
			{
				MainForm.WindowState = FormWindowState.Normal;
			}

			MainForm.Activate(); //put it to the front
		}
	}
}
