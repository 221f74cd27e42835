using System;
using System.IO.Ports;
using ZENSATIA.Ubiquity.SEC;
using System.IO;
using Microsoft.Win32;
using SerialToEthernetConfigurator.Util;

namespace SerialToEthernetConfigurator.Model
{
    /// <summary>
    /// Wraps SECCtrl and the registry settings; every public call logs failures and swallows them
    /// instead of throwing to the UI.
    /// </summary>
    class AppLogic
    {

        private SECCtrl secCtrl;

        /// <summary>
        /// Full registry path including the hive, as Registry.GetValue and SetValue expect; writing
        /// under HKEY_LOCAL_MACHINE usually needs elevation.
        /// </summary>
        private const string KeysPath = @"HKEY_LOCAL_MACHINE\SOFTWARE\ZENSATIA\SerialToEthernetConnector";

        /* Predefined values for initial configuration */
        private RoleEnum defaultRole = RoleEnum.Client;
        private string defaultPortName = "COM5";
        /// <summary>
        /// Empty, so a fresh configuration has no server to connect to until the user enters one.
        /// </summary>
        private string defaultServerAddress = "";
        private int defaultServerPort = 9999;
        private int defaultBaudRate = 115200;
        private int defaultDataBits = 8;
        private EncapsulationEnum defaultEncapsulation = EncapsulationEnum.RawSerial;
        private int defaultNagleAlgorithm = 0;
        private int defaultStrictedBaudRate = 0;
        private Parity defaultParity = Parity.None;
        private StopBits defaultStopBits = StopBits.One;
        private FlowControlEnum defaultFlowControl = FlowControlEnum.None;
        private int defaultEnableLog = 0;
        private int defaultLogVerbosityLevel = 0;

                
        /// <summary>
        /// Creating AppLogic reconfigures the static Log, so a second instance resets its path and
        /// limits.
        /// </summary>
        public AppLogic() 
        {
            secCtrl = new SECCtrl();
            InitializeLogs();
        }


        private void InitializeLogs()
        {
            Log.Config config = new Log.Config();
            // Logs go under the common application data folder, shared by all users, for example
            // C:\ProgramData\ZENSATIA\SerialToEthernetConfigurator.
            config.LogPath = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ZENSATIA\\SerialToEthernetConfigurator");
            config.VerbosityLevel = Log.Verbosity.DEBUG;
            // Three files of about 1 MB each, so roughly 3 MB of log history is kept before the
            // oldest is overwritten.
            config.PoolSize = 3;
            config.MaxSize = 1000000;
            Log.Configure(config);
        }


        /// <summary>
        /// Only the address, port and COM name come from the caller; every serial and protocol
        /// setting uses the class defaults. A failure is logged and not reported.
        /// </summary>
        public void AddNewConnection(string ipAddress, int port, string comPort)
        {
 
            SECConnectionData connData = new SECConnectionData();

            connData.PortName = comPort;
            connData.Role = defaultRole;
            connData.ServerAddress = ipAddress;
            connData.ServerPort = port;
            connData.Encapsulation = defaultEncapsulation;
            connData.NagleAlgorithm = defaultNagleAlgorithm;
            connData.StrictedBaudRate = defaultStrictedBaudRate;
            connData.BaudRate = defaultBaudRate;
            connData.DataBits = defaultDataBits;
            connData.Parity = defaultParity;
            connData.StopBits = defaultStopBits;
            connData.FlowControl = defaultFlowControl;
            connData.EnableLog = defaultEnableLog;
            connData.LogVerbosityLevel = defaultLogVerbosityLevel;
 
            try
            {
                secCtrl.OpenConnection(connData);
            }
            catch (Exception e)
            {
                Log.WriteLine(Log.Verbosity.DEBUG, "Failed to open the connection to " + connData.PortName);
                Log.WriteLine(Log.Verbosity.DEBUG, e.StackTrace);
            }
        }


        public void CloseAllConnections()
        {
            try
            {
                secCtrl.CloseAllConnections();
            }
            catch (Exception e)
            {
                Log.WriteLine(Log.Verbosity.DEBUG, "Failed to close all connections ");
                Log.WriteLine(Log.Verbosity.DEBUG, e.StackTrace);
            }
        }


        /// <summary>
        /// Returns true when the service already has a connection on this port name, and false on
        /// any error, including when the service cannot be reached.
        /// </summary>
        public bool IsCOMPortValid(string portName)
        {
            try
            {
                return secCtrl.IsPortValid(portName);
            }
            catch (Exception e)
            {
                Log.WriteLine(Log.Verbosity.DEBUG, "Failed to check " + portName + " status.");
                Log.WriteLine(Log.Verbosity.DEBUG, e.StackTrace);
                return false;
            }
        }


        /// <summary>
        /// An address, port or COM name missing from the registry arrives here as "", 0 or "" and
        /// is still passed on to AddNewConnection.
        /// </summary>
        public void AddConnectionFromRegistry()
        {
            string serverAddress = "";
            int port = 0;
            string comPort = "";

            try
            {
                serverAddress = GetServerAddressRegistryValueOrEmpty();
                port = GetPortRegistryValueOrZero();
                comPort = this.GetCOMPortValueOrEmpty();

                AddNewConnection(serverAddress, port, comPort);
            }
            catch (Exception)
            {
                Log.WriteLine(Log.Verbosity.DEBUG, "AddConnectionFromRegistry has failed.");
                Log.WriteLine(Log.Verbosity.DEBUG, "serverAddress " + serverAddress);
                Log.WriteLine(Log.Verbosity.DEBUG, "port " + port);
                Log.WriteLine(Log.Verbosity.DEBUG, "comPort " + comPort);
            }
        }


        public void DeleteOldConnection(string oldPortName)
        {
            try
            {
                secCtrl.CloseConnection(oldPortName);
            }
            catch (Exception e)
            {
                Log.WriteLine(Log.Verbosity.DEBUG, "Failed to close the connection to " + oldPortName);
                Log.WriteLine(Log.Verbosity.DEBUG, e.StackTrace);
            }
        }


        /**
        * This method returns the value of the registry setting representing the IP address of the remote TCP
        * server.
        * @return the value of the IPAddress key if it exists, empty string otherwise
        */
        public string GetServerAddressRegistryValueOrEmpty()
        {
            try
            {
                // GetValue returns null when the key itself is missing and the default when only
                // the value is missing; both cases become "".
                string ipAddress = (string)Registry.GetValue(KeysPath, "IPAddress", "");
                return ipAddress == null ? "" : ipAddress;
            }
            catch (Exception)
            {
                return "";
            }
        }


        public string GetDefaultServerAddress()
        {
            return defaultServerAddress;
        }


        /**
        * This method returns the value of the registry setting representing the port number of the remote TCP
        * server.
        * @return the value of the Port key if it exists, 0 otherwise
        */
        public int GetPortRegistryValueOrZero()
        {
            try
            {
                // If the value exists with a non-DWORD kind, the cast throws and 0 is returned.
                int port = (int)Registry.GetValue(KeysPath, "Port", 0);
                return port;
            }
            catch (Exception)
            {
                return 0;
            }
        }


        public int GetDefaultPort()
        {
            return defaultServerPort;
        }


        /**
        * This method returns the value of the registry setting representing the name of the COM port to use.
        * @return the value of the COMPort key if it exists, empty string otherwise
        */
        public string GetCOMPortValueOrEmpty()
        {
            try
            {
                string comPort = (string)Registry.GetValue(KeysPath, "COMPort", "");
                return comPort == null ? "" : comPort;
            }
            catch (Exception)
            {
                return "";
            }
        }

        public string GetDefaultCOMPort()
        {
            return defaultPortName;
        }


        /**
        * This method sets the value of the registry to the IP address of the remote TCP server.
        * @return true if the update operation succeeded, false otherwise
        */
        public bool SetServerAddressKey(string ipAddress)
        {
            try
            {
                Registry.SetValue(KeysPath, "IPAddress", ipAddress, RegistryValueKind.String);
                return true;
            }
            catch (Exception e)
            {
                Log.WriteLine(Log.Verbosity.DEBUG, "Failed to write " + ipAddress);
                Log.WriteLine(Log.Verbosity.DEBUG, e.StackTrace);
                return false;
            }
        }


        /**
        * This method sets the value of the registry controlling the TCP port to use when sending requests to
        * the server.
        * @return true if the update operation succeeded, false otherwise
        */
        public bool SetPortKey(int port)
        {
            try
            {
                Registry.SetValue(KeysPath, "Port", port, RegistryValueKind.DWord);
                return true;
            }
            catch (Exception e)
            {
                Log.WriteLine(Log.Verbosity.DEBUG, "Failed to write " + port);
                Log.WriteLine(Log.Verbosity.DEBUG, e.StackTrace);
                return false;
            }
        }

        /**
        * This method sets the name of the serial COM port to use.
        * @return true if the update operation succeeded, false otherwise
        */
        public bool SetCOMPortKey(string comPort)
        {
            try
            {
                Registry.SetValue(KeysPath, "COMPort", comPort, RegistryValueKind.String);
                return true;
            }
            catch (Exception e)
            {
                Log.WriteLine(Log.Verbosity.DEBUG, "Failed to write " + comPort);
                Log.WriteLine(Log.Verbosity.DEBUG, e.StackTrace);
                return false;
            }
        }


    }
}
