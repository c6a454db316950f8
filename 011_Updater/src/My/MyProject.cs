/*
 * Starts the updater through the Visual Basic application model. Main sets the text rendering
 * default, then runs the one MyApplication that the MyProject property creates on first use. The
 * base class calls OnCreateMainForm to make FrmUpdater the main form.
 */
using System;
using System.Windows.Forms;
using Microsoft.VisualBasic.ApplicationServices;

namespace Updater.My
{
    /// <summary>
    /// My.Application of the program: starts FrmUpdater.
    /// </summary>
    internal static class MyProject
    {
        private static MyApplication _application;

        internal static MyApplication Application
        {
            get
            {
                if (_application == null)
                {
                    _application = new MyApplication();
                }
                return _application;
            }
        }
    }

    internal class MyApplication : WindowsFormsApplicationBase
    {
        public MyApplication() : base(AuthenticationMode.Windows)
        {
            this.IsSingleInstance = false;
            this.EnableVisualStyles = true;
            this.SaveMySettingsOnExit = false;
            // The program exits once FrmUpdater closes.
            this.ShutdownStyle = ShutdownMode.AfterMainFormCloses;
        }

        [STAThread]
        internal static void Main(string[] Args)
        {
            // This has to come before any window is created, so it runs before Run.
            System.Windows.Forms.Application.SetCompatibleTextRenderingDefault(false);
            MyProject.Application.Run(Args);
        }

        protected override void OnCreateMainForm()
        {
            this.MainForm = new FrmUpdater();
        }
    }
}
