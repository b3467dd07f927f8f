/*
 * Describes the Windows service to the .NET installer framework. The constructor builds a process
 * installer that runs the service under LocalSystem and a service installer with automatic start.
 * Both the display name and the service name come from a /serviceName command-line argument when
 * one is given, and from "evraTor" otherwise.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ServiceProcess;
using System.ComponentModel;
using System.Configuration.Install;

namespace evraTor
{
    /// <summary>
    /// RunInstaller(true) makes install tools pick up this class when they scan the assembly.
    /// </summary>
    [RunInstallerAttribute(true)]
    public class ProjectInstaller : Installer
    {
        private IContainer components;
        private ServiceProcessInstaller evraTorProcessInstaller;
        private ServiceInstaller evraTorInstaller;


        public ProjectInstaller()
        {
            InitializeComponent();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// The service name is read once here, before the installers are added, so DisplayName and
        /// ServiceName always match.
        /// </summary>
        private void InitializeComponent()
        {
            evraTorProcessInstaller = new ServiceProcessInstaller();
            evraTorInstaller = new ServiceInstaller();

            //
            //serviceProcessInstaller
            //
            evraTorProcessInstaller.Account = ServiceAccount.LocalSystem;
            evraTorProcessInstaller.Password = null;
            evraTorProcessInstaller.Username = null;
            string serviceName = getServiceName();
            //
            //serviceInstaller
            //
            evraTorInstaller.Description = "security communication engine";
            evraTorInstaller.DisplayName = serviceName;
            evraTorInstaller.ServiceName = serviceName;
            evraTorInstaller.StartType = ServiceStartMode.Automatic;
            //
            //ProjectInstaller
            //
            this.Installers.AddRange(new Installer[] {
                this.evraTorProcessInstaller,
                this.evraTorInstaller});

        }

        /// <summary>
        /// Takes the text after "/serviceName" from any command-line argument, matching without
        /// regard to case and removing every "=". For example, "/serviceName=secA" gives "secA".
        /// The last matching argument wins, and any exception falls back to "evraTor".
        /// </summary>
        private string getServiceName()
        {
            try
            {
                string serviceName = "evraTor";
                string[] commandLineArgs = Environment.GetCommandLineArgs();
                string paramToFind = "/serviceName";
                // Index 0 of GetCommandLineArgs is the program itself, so the scan starts at 1.
                for (int i = 1; i < commandLineArgs.Length; i++)
                {

                    if (commandLineArgs[i].ToUpper().Contains(paramToFind.ToUpper()))
                    {
                        int index = commandLineArgs[i].ToUpper().IndexOf(paramToFind.ToUpper());
                        if (index > -1)
                        {
                            serviceName = commandLineArgs[i].Substring(index + paramToFind.Length).Replace("=", "");
                        }

                    }
                }
                return serviceName;
            }
            catch
            {
                return "evraTor";
            }
        }

    }
}
