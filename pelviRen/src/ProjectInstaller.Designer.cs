using System.Collections.Generic;
using System.ComponentModel;
using System.Configuration.Install;
using System.Linq;
using System.ServiceProcess;


namespace pelviRen
{
    [RunInstaller(true)]
    public class ProjectInstaller : Installer
    {

        //Installer overrides dispose to clean up the component list.
        [System.Diagnostics.DebuggerNonUserCode()]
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

        //Required by the Component Designer
        private System.ComponentModel.IContainer components;

        // NOTE: The following procedure is required by the Component Designer
        // It can be modified using the Component Designer.  
        // Do not modify it using the code editor.
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            ServiceProcessInstaller1 = new ServiceProcessInstaller();
            ServiceInstaller1 = new ServiceInstaller();
            // 
            // ServiceProcessInstaller1
            // 
            ServiceProcessInstaller1.Account = ServiceAccount.LocalSystem;
            ServiceProcessInstaller1.Password = null;
            ServiceProcessInstaller1.Username = null;
            // 
            // ServiceInstaller1
            // 
            ServiceInstaller1.Description = "Provides easy access to Fiscal Printers from legacy applications";
            ServiceInstaller1.DisplayName = "FiscalPrinter";
            ServiceInstaller1.ServiceName = "FiscalPrinterService";
            ServiceInstaller1.StartType = ServiceStartMode.Automatic;
            // 
            // ProjectInstaller
            // 
            Installers.AddRange(new Installer[] { ServiceProcessInstaller1, ServiceInstaller1 });
        }
        internal virtual ServiceProcessInstaller ServiceProcessInstaller1 { get; set; }

        internal virtual ServiceInstaller ServiceInstaller1 { get; set; }

        public ProjectInstaller()
        {
            InitializeComponent();
        }
    }

}
