using System;
using System.Linq;
using System.Windows;
using SerialToEthernetConfigurator.Model;

namespace SerialToEthernetConfigurator
{
    /// <summary>
    /// Interaction logic for App.xaml
    /// </summary>
    public partial class App : Application
    {


        /// <summary>
        /// Set only when the process is started with exactly one argument equal to
        /// "-UninstallAllCOMPorts"; otherwise it stays false.
        /// </summary>
        public static bool UninstallAllConnectionsOnly;

        protected override void OnStartup(StartupEventArgs e)
        {

            string[] args = e.Args;
 
            // Any extra argument or different casing leaves the flag false, so normal startup
            // proceeds.
            if (args.Count() == 1 && args.First() == "-UninstallAllCOMPorts")
            {
                UninstallAllConnectionsOnly = true;
            }

            // Closes every SEC connection and ends without loading the main window.
            if (UninstallAllConnectionsOnly)
            {
                new AppLogic().CloseAllConnections();
                StartupUri = null;
                Shutdown();
            }

        }

    }
}
