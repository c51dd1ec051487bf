/*
 * Registers the service for installation. The installer runs it under the LocalSystem account with
 * automatic start, and takes both the service name and the display name from a /serviceName switch
 * on the install command line, defaulting to GalaxyService.
 */
using System.Configuration.Install;
using System;
using System.ComponentModel;
using System.ServiceProcess;

namespace GalaxyService
{
    /// <summary>
    /// RunInstaller(true) lets installation tools such as InstallUtil find and run this installer.
    /// </summary>
    [RunInstaller(true)]
    public class ProjectInstaller : Installer
    {
        private IContainer components;
        private ServiceProcessInstaller GalaxyServiceInstaller;
        private ServiceInstaller ServiceInstaller;

        public ProjectInstaller()
        {
            InitializeComponent();
        }

        private void GalaxyServiceInstaller_AfterInstall(object sender, InstallEventArgs e)
        {

        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.GalaxyServiceInstaller = new System.ServiceProcess.ServiceProcessInstaller();
            this.ServiceInstaller = new System.ServiceProcess.ServiceInstaller();
            // 
            // GalaxyServiceInstaller
            // 
            this.GalaxyServiceInstaller.Account = ServiceAccount.LocalSystem;
            this.GalaxyServiceInstaller.Password = null;
            this.GalaxyServiceInstaller.Username = null;
            this.GalaxyServiceInstaller.AfterInstall += GalaxyServiceInstaller_AfterInstall;

            string serviceName = getServiceName();

            // ServiceInstaller
            // 
            this.ServiceInstaller.Description = "Honeywell Galaxy Integration";
            this.ServiceInstaller.DisplayName = serviceName;
            this.ServiceInstaller.ServiceName = serviceName;
            this.ServiceInstaller.StartType = ServiceStartMode.Automatic;
            // 
            // ProjectInstaller
            // 
            this.Installers.AddRange(new System.Configuration.Install.Installer[] {
            this.GalaxyServiceInstaller,
            this.ServiceInstaller});

        }
        #endregion

        /// <summary>
        /// Scans every argument after the executable path for /serviceName, ignoring case, and
        /// keeps the text after it with every '=' removed, so /serviceName=GalaxyB gives GalaxyB. A
        /// later match overrides an earlier one, a switch with nothing after it gives an empty
        /// name, and any exception falls back to GalaxyService.
        /// </summary>
        private string getServiceName()
        {
            try
            {
                string strServiceName = "GalaxyService";

                string[] strArr = Environment.GetCommandLineArgs();
                string serviceNameSwitch = "/serviceName";
                for (int intCmd = 1; intCmd < strArr.Length; intCmd++)
                {
                   
                    if (strArr[intCmd].ToUpper().Contains(serviceNameSwitch.ToUpper()))
                    {
                        int x = strArr[intCmd].ToUpper().IndexOf(serviceNameSwitch.ToUpper());
                        if (x > -1)
                        {
                            strServiceName = strArr[intCmd].Substring(x + serviceNameSwitch.Length).Replace("=", "");
                        }
                    }
                    
                }

                return strServiceName;
            }
            catch
            {
                return "GalaxyService";
            }
        }
    }
}
