/*
 * Installer that the .NET installation tools run to register the executable as the Windows service
 * secMngService, which starts automatically under the LocalSystem account. The constructor builds
 * both installers and adds them to Installers, and Dispose frees the designer container when there
 * is one.
 */
using System.ComponentModel;
using System.Configuration.Install;
using System.ServiceProcess;

namespace secMngService
{
    [RunInstaller(true)]
    public class ProjectInstaller : System.Configuration.Install.Installer
    {
        private System.ComponentModel.IContainer components;
        private System.ServiceProcess.ServiceProcessInstaller secServiceProcessInstaller;
        private System.ServiceProcess.ServiceInstaller secServiceInstaller;

        public ProjectInstaller()
        {
            InitializeComponent();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code
        private void InitializeComponent()
        {
            this.secServiceProcessInstaller = new System.ServiceProcess.ServiceProcessInstaller();
            this.secServiceInstaller = new System.ServiceProcess.ServiceInstaller();
            // secServiceProcessInstaller
            this.secServiceProcessInstaller.Account = System.ServiceProcess.ServiceAccount.LocalSystem;
            this.secServiceProcessInstaller.Password = null;
            this.secServiceProcessInstaller.Username = null;
            // secServiceInstaller
            this.secServiceInstaller.ServiceName = "secMngService";
            this.secServiceInstaller.StartType = System.ServiceProcess.ServiceStartMode.Automatic;
            // ProjectInstaller
            this.Installers.AddRange(new System.Configuration.Install.Installer[] {
            this.secServiceProcessInstaller,
            this.secServiceInstaller});

        }
        #endregion
    }
}
