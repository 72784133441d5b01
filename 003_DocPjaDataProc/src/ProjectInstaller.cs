/*
 * Installer that installation tools find through RunInstaller(true). It registers the
 * DocPjaDataProc service to run as LocalSystem and start automatically, with a display name and
 * description. InitializeComponent, called from the constructor, builds the process installer and
 * the service installer and adds both to Installers. The service name set there is the one the
 * service control manager uses to find the service.
 */
using System.ComponentModel;
using System.Configuration.Install;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.ServiceProcess;

namespace DocPjaDataProc
{
    [RunInstaller(true)]
    public class ProjectInstaller : Installer
    {
        private IContainer components;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        [AccessedThroughProperty("ServiceProcessInstaller1")]
        private ServiceProcessInstaller _ServiceProcessInstaller1;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        [AccessedThroughProperty("ServiceInstaller1")]
        private ServiceInstaller _ServiceInstaller1;
        [DebuggerNonUserCode()]
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing && components != null)
                {
                    components.Dispose();
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        // NOTE: The following procedure is required by the Component Designer
        // It can be modified using the Component Designer.
        // Do not modify it using the code editor.
        [DebuggerStepThrough()]
        private void InitializeComponent()
        {
            this.ServiceProcessInstaller1 = new System.ServiceProcess.ServiceProcessInstaller();
            this.ServiceInstaller1 = new System.ServiceProcess.ServiceInstaller();
            // 
            // ServiceProcessInstaller1
            // 
            this.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem;
            this.ServiceProcessInstaller1.Password = null;
            this.ServiceProcessInstaller1.Username = null;
            // 
            // ServiceInstaller1
            // 
            this.ServiceInstaller1.Description = "Responsável por processar as logs de bilhetagem vinda dos clientes";
            this.ServiceInstaller1.DisplayName = "DOC|PJA Data Proc";
            this.ServiceInstaller1.ServiceName = "DocPjaDataProc";
            this.ServiceInstaller1.StartType = System.ServiceProcess.ServiceStartMode.Automatic;
            // 
            // ProjectInstaller
            // 
            this.Installers.AddRange(new System.Configuration.Install.Installer[] {
            this.ServiceProcessInstaller1,
            this.ServiceInstaller1});
        }
        /// <summary>
        /// The setter is synchronized on the instance, while the getter just returns the backing
        /// field. ServiceInstaller1 follows the same pattern.
        /// </summary>
        internal virtual ServiceProcessInstaller ServiceProcessInstaller1
        {
            get
            {
                return _ServiceProcessInstaller1;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _ServiceProcessInstaller1 = value;
            }
        }
        internal virtual ServiceInstaller ServiceInstaller1
        {
            get
            {
                return _ServiceInstaller1;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _ServiceInstaller1 = value;
            }
        }
        /// <summary>
        /// Without this call Installers stays empty and installing registers nothing.
        /// </summary>
        public ProjectInstaller()
        {
            InitializeComponent();
        }
    }
}
