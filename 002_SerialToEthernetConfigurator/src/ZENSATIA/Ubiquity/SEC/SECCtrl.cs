/*
 * Manages serial-to-network connections through a Windows service and a native library. Each
 * public operation follows the same steps: make sure the service is running, attach to it with
 * retries, do the work through native calls, and detach in a finally block even when a step
 * throws. Connections are found by walking the native connection list and comparing each entry's
 * port.name parameter. Opening a connection deletes any connection already on the same port,
 * creates a new one, sets its parameters as tag/value pairs, registers it with the service and
 * polls until the port reports ready. If any of this fails, the whole sequence runs once more.
 */
using System;
using System.ServiceProcess;
using System.Threading;
using System.Runtime.InteropServices;
using System.IO.Ports;

namespace ZENSATIA.Ubiquity.SEC
{
    /// <summary>
    /// Envelope class containing native calls to C DLL Library
    /// </summary>
    internal class SECCtrl
    {
        /// <summary>
        /// Returns Last Error Code
        /// </summary>
		/// <returns>Last Error Code</returns>
        [DllImport("sec.dll", CharSet = CharSet.Unicode)]
        private static extern int sec_GetLastError();

        /// <summary>
        /// ConnectService passes the string "." as host. Object parameters marshal as VARIANTs by
        /// default, so the native side receives a variant here.
        /// </summary>
        [DllImport("sec.dll", CharSet = CharSet.Unicode)]
        private static extern bool sec_ConnectService(ref Object host);

        [DllImport("sec.dll", CharSet = CharSet.Unicode)]
        private static extern bool sec_DisconnectService();
        
        /// <summary>
        /// On success the list comes back as an object array of boxed int ids, which
        /// GetConnectionIdFromPortName unpacks.
        /// </summary>
        [DllImport("sec.dll", CharSet = CharSet.Unicode)]
        private static extern bool sec_GetConnectionsList(ref Object ids);

        /// <summary>
        /// CreateAndAddConnection picks SERVER for the Server role and CLIENT for every other role.
        /// </summary>
        public enum CONNECTION_TYPE
        {
            CONNECTION_TYPE_SERVER = 0,
            CONNECTION_TYPE_CLIENT = 1,
            CONNECTION_TYPE_UDP = 2
        };
        
        /// <summary>
        /// The new id is returned through the ref parameter; the caller starts it at -1.
        /// </summary>
        [DllImport("sec.dll", CharSet = CharSet.Unicode)]
        private static extern bool sec_CreateConnection(CONNECTION_TYPE connectionType, ref int id);

        [DllImport("sec.dll", CharSet = CharSet.Unicode)]
        private static extern bool sec_DeleteAllConnections();

        [DllImport("sec.dll", CharSet = CharSet.Unicode)]
        private static extern bool sec_DeleteConnection(int id);

        [DllImport("sec.dll", CharSet = CharSet.Unicode)]
        private static extern bool sec_AddConnectionService(int id);

        [DllImport("sec.dll", CharSet = CharSet.Unicode)]
        private static extern bool sec_UpdateConnectionStatus(int id);

        /// <summary>
        /// Tag and value both travel as VARIANTs, so one entry point can read strings, ints or
        /// arrays.
        /// </summary>
        [DllImport("sec.dll", CharSet = CharSet.Unicode)]
        private static extern bool sec_GetParam(int id, ref Object tag, ref Object val);
                
        /// <summary>
        /// The value can be a string, an int or a nested object array, as CreateAndAddConnection
        /// shows for network.host.
        /// </summary>
        [DllImport("sec.dll", CharSet = CharSet.Unicode)]
        private static extern bool sec_SetParam(int id, ref Object tag, ref Object val);

        [DllImport("sec.dll", CharSet = CharSet.Unicode)]
        private static extern bool sec_ApplyConnection(int id);


        /// <summary>
        /// Reduces the raw numeric port status to three states; only Ready ends the polling in
        /// WaitForPortReady.
        /// </summary>
        private enum PortState
        {
            Disconnect = 0,
            Ready,
            Error
        }


        public static readonly string secServiceName = "sec_service";

        /// <summary>
        /// Used for every WaitForStatus call, which throws System.ServiceProcess.TimeoutException
        /// when 20 seconds pass without the target status.
        /// </summary>
        public static readonly int timeoutMs = 20000;

        /// <summary>
        /// OpenConnection makes at most this many full attempts, so with 2 there is one retry.
        /// </summary>
        private const int numRetries = 2;


        /** 
         * This method is used to know if the SEC service is installed.
         * @return true if the SEC service is installed
         */
        public static bool IsInstalled
        {
            get { return true; }
        }


        /** 
        * Opens a new connection as specified in the arguments
        * @arg connData connection data for the new connection
        */
        public void OpenConnection(SECConnectionData connData)
        {
            if (!IsInstalled)
            {
                throw new SECException("SEC isn't installed");
            }

            // Every attempt repeats the whole start, attach, delete and create sequence. The
            // finally detaches after each attempt, including the successful return.
            for (int i=0; i< numRetries; ++i)
            {
                try
                {
                    StartService();
                    ConnectService();

                    // This keeps a port from ending up with two connections. When no connection
                    // uses the port, the lookup returns -1 and DeleteConnection skips it.
                    DeleteConnection(GetConnectionIdFromPortName(connData.PortName));

                    // There is no catch here, so an exception from StartService, ConnectService or
                    // the polling leaves the loop at once, after the finally has run, and the
                    // retry is skipped.
                    if (CreateAndAddConnection(connData))
                    {
                        return;
                    }
                }
                finally
                {
                    DisconnectService();
                }
            }

            // Reached only when both attempts return false from CreateAndAddConnection.
            throw new SECException("Error creating and adding new SEC connection");
        }


        public void CloseConnection(string portName)
        {
            try
            {
                StartService();
                ConnectService();

                // An unknown port name resolves to -1, so nothing is deleted and no error is
                // raised.
                DeleteConnection(GetConnectionIdFromPortName(portName));
            }
            finally
            {
                DisconnectService();
            }
        }


        public void CloseAllConnections()
        {
            try
            {
                StartService();
                ConnectService();

                // The native result is ignored, so a failed bulk delete does not throw.
                DeleteAllConnections();
            }
            finally
            {
                DisconnectService();
            }
        }


        /**
        * Checks if the given port is valid.
        * @param portName name of the port to be checked
         * @return true if the port is valid
        */
        public bool IsPortValid(string portName)
        {
            try
            {
                StartService();
                ConnectService();

                // True only when some connection's port.name equals portName by exact,
                // case-sensitive comparison. This does not test whether the physical port exists.
                return (GetConnectionIdFromPortName(portName) >= 0);
            }
            finally
            {
                DisconnectService();
            }
        }


        /// <summary>
        /// The sec_SetParam results are not checked, so a rejected parameter does not stop
        /// creation. Only the create call, the service registration and the ready wait decide the
        /// result.
        /// </summary>
        private bool CreateAndAddConnection(SECConnectionData connData)
        {
            int connectionId = -1;

            CONNECTION_TYPE connType = (connData.Role == RoleEnum.Server) ?
                CONNECTION_TYPE.CONNECTION_TYPE_SERVER : CONNECTION_TYPE.CONNECTION_TYPE_CLIENT;

            if (!sec_CreateConnection(connType, ref connectionId))
            {
                return false;
            }

            // Declared as object so each tag/value pair can be reassigned to a string, an int or
            // an array before being passed by ref.
            object tag = 0;
            object val = 0;

            tag = "name";
            // For example, a client on COM5 is named "Client_COM5".
            val = (connData.Role == RoleEnum.Server ? "Server_" : "Client_") + connData.PortName;
            sec_SetParam(connectionId , ref tag, ref val);

            tag = "port.name";
            val = connData.PortName;
            sec_SetParam(connectionId , ref tag, ref val);

            tag = "port.type";
            if (connData.Role == RoleEnum.Server)
            {
                val = "Real";
            }
            else
            {
                val = "Virtual";
            }
            sec_SetParam(connectionId , ref tag, ref val);

            tag = "protocol.type";
            // Any encapsulation other than the two checked here maps to RTELNET.
            if (connData.Encapsulation == EncapsulationEnum.RawSerial)
            {
                val = "RAW";
            }
            else if (connData.Encapsulation == EncapsulationEnum.DataPortConfigCtrlSignals)
            {
                val = "TELNET";
            }
            else /* EncapsulationEnum.RfcTelnetExtension */
            {
                val = "RTELNET";
            }
            sec_SetParam(connectionId , ref tag, ref val);

            tag = "network.nagle.enable";
            val = connData.NagleAlgorithm;
            sec_SetParam(connectionId, ref tag, ref val);

            tag = "port.stricted.enable";
            val = connData.StrictedBaudRate;
            sec_SetParam(connectionId, ref tag, ref val);

            tag = "port.settings";
            // With the AppLogic defaults (115200 baud, no parity, 8 data bits, one stop bit, no
            // flow control) the value is "115200,N,8,1,N".
            val = BuildPortSettingsStr(connData);
            sec_SetParam(connectionId , ref tag, ref val);
           
            tag = "ctrlsconn.rts";
            val = 1;
            sec_SetParam(connectionId, ref tag, ref val);

            tag = "ctrldisconn.rts";
            val = 1;
            sec_SetParam(connectionId, ref tag, ref val);

            tag = "log.enable";
            val = connData.EnableLog;
            sec_SetParam(connectionId, ref tag, ref val);

            // A server sets only its listening port, and a client sets only the host list.
            if (connData.Role == RoleEnum.Server)
            {
                tag = "network.incomeport.port";
                val = connData.ServerPort;
                sec_SetParam(connectionId , ref tag, ref val);
            }
            else
            {
                // The host list is an array of one element, which is itself a two-element array of
                // address and port.
                Object[] hosts = new Object[1];
                hosts[0] = new Object[] {connData.ServerAddress, connData.ServerPort};
                tag = "network.host";
                val = hosts;
                sec_SetParam(connectionId , ref tag, ref val);
            }

            // If registration fails, the connection just created is deleted so no unregistered
            // entry is left. The false result lets OpenConnection retry.
            if (!sec_AddConnectionService(connectionId))
            {
                sec_DeleteConnection(connectionId);
                return false;
            }


            // If the port never becomes ready, the registered connection stays in place. On the
            // next attempt it carries the same port.name, so the delete-by-port-name step removes
            // it before a new one is created.
            if (WaitForPortReady(connectionId, connData.Role))
            {
                return true;
            }

            return false;
        }


        private bool WaitForPortReady(int connectionId, RoleEnum role)
        {
            object tag = 0;
            object val = 0;

            // Polls 100 times, 100 ms apart, which gives roughly 10 seconds plus the time the
            // calls take.
            for (int i = 0; i < 100; ++i)
            {
                // Only the status read is used; the list goes to its own variable, so that a failed
                // status read never leaves the list array in val.
                object list = 0;
                sec_GetConnectionsList(ref list);
                tag = "status.port.state";
                sec_GetParam(connectionId, ref tag, ref val);

                PortState portState = GetPortState(val, role);

                if (portState == PortState.Ready)
                {
                    return true;
                }

                Thread.Sleep(100);
            }
            return false;
        }


        private PortState GetPortState(Object value, RoleEnum role)
        {
            // A null status counts as Error, which keeps polling rather than failing at once.
            if (value == null)
            {
                return PortState.Error;
            }

            if (role == RoleEnum.Server)
            {
                // The unboxing casts throw InvalidCastException unless the status arrives as a
                // boxed int. That exception propagates out of OpenConnection.
                int val = (int)value;
                
                // For a server, status 0 means disconnected, 1 or 2 means ready, and anything else
                // is an error.
                switch (val)
                {
                    case 0:
                        return PortState.Disconnect;
                    case 1:
                    case 2:
                        return PortState.Ready;
                    case 3:
                    case 4:
                        return PortState.Error;
                    default:
                        return PortState.Error;
                }
            }
            else  /* Client */
            {
                int val = (int)value;

                // For a client, only status 1 counts as ready.
                switch (val)
                {
                    case 0:
                        return PortState.Disconnect;
                    case 1:
                        return PortState.Ready;
                    default:
                        return PortState.Error;
                }
            }
        }


        private void DeleteAllConnections()
        {
            sec_DeleteAllConnections();
        }


        private void DeleteConnection(int connId)
        {
            // A negative id is the lookup's not-found result, so it is skipped.
            if (connId >= 0)
            {
                sec_DeleteConnection(connId);
            }
        }


        private void ConnectService()
        {
            // Tries up to 100 times, 100 ms apart (about 10 seconds), then throws SECException.
            for (int i = 0; i < 100; ++i)
            {
                // The value is reset before every try, so each call receives "." even if an
                // earlier call replaced it through the ref parameter.
                object val = ".";
                if (sec_ConnectService(ref val))
                {
                    return;
                }
                Thread.Sleep(100);
            }
            throw new SECException("Failed to connect service");
        }


        private void DisconnectService()
        {
            // The result is ignored. Every public operation calls this from a finally block, even
            // when ConnectService threw.
            sec_DisconnectService();
        }


        /// <summary>
        /// Brings the service to Running from stopped, stop-pending, paused or pause-pending. Other
        /// states go straight to the final wait.
        /// </summary>
        private void StartService()
        {
            // The using block disposes the controller on every path, including the early return
            // for Running.
            using (ServiceController sc = new ServiceController(secServiceName))
            {
                switch (sc.Status)
                {
                    case ServiceControllerStatus.Running:
                        return;
                    case ServiceControllerStatus.Stopped:
                        sc.Start();
                        break;
                    case ServiceControllerStatus.StopPending:
                        // Waits for the pending stop to finish so that Start is called on a
                        // stopped service.
                        sc.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromMilliseconds(timeoutMs));
                        sc.Start();
                        break;
                    case ServiceControllerStatus.Paused:
                    case ServiceControllerStatus.PausePending:
                        // Pause-pending waits until the service is Paused, and then the service is
                        // resumed.
                        sc.WaitForStatus(ServiceControllerStatus.Paused, TimeSpan.FromMilliseconds(timeoutMs));
                        sc.Continue();
                        break;
                }

                // StartPending, ContinuePending and the states started or resumed above all end
                // here. The wait throws if the service is not Running within timeoutMs.
                sc.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromMilliseconds(timeoutMs));
            }
        }


        private void StopService()
        {
            ServiceController sc = new ServiceController(secServiceName);
 
            switch (sc.Status)
            {
                case ServiceControllerStatus.Stopped:
                    return;
                case ServiceControllerStatus.Running:
                    sc.Stop();
                    break;
                case ServiceControllerStatus.StartPending:
                case ServiceControllerStatus.ContinuePending:
                    sc.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromMilliseconds(timeoutMs));
                    sc.Stop();
                    break;
                case ServiceControllerStatus.PausePending:
                    sc.WaitForStatus(ServiceControllerStatus.Paused, TimeSpan.FromMilliseconds(timeoutMs));
                    sc.Stop();
                    break;
            }

            sc.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromMilliseconds(timeoutMs));
        }


        /// <summary>
        /// Returns the id of the first connection whose port.name matches. It returns -1 when there
        /// is no match, when the list call fails, or when the list is not an object array.
        /// </summary>
        private int GetConnectionIdFromPortName(string portName)
        {
            object tag;
            object val = 0;
            object list = 0;
            if (sec_GetConnectionsList(ref list))
            {
                Object[] ids = list as object[];
                if (ids != null)
                {
                    foreach (var id in ids)
                    {
                        tag = "port.name";
                        // Each id must be a boxed int for the cast, and val is reused across
                        // iterations for the read.
                        sec_GetParam((int)id, ref tag, ref val);

                        if (val.ToString() == portName)
                        {
                            return (int)id;
                        }
                    }
                }
            }

            return -1;
        }


        /// <summary>
        /// Builds "baud,parity,databits,stopbits,flow", for example "9600,E,7,2,X". A parity or
        /// stop-bits value outside the listed cases adds no segment.
        /// </summary>
        private string BuildPortSettingsStr(SECConnectionData connData)
        {
            string portSettings = connData.BaudRate + ",";
            if (connData.Parity == Parity.None)
            {
                portSettings += "N,";
            }
            else if (connData.Parity == Parity.Odd)
            {
                portSettings += "O,";
            }
            else if (connData.Parity == Parity.Even)
            {
                portSettings += "E,";
            }
            else if (connData.Parity == Parity.Mark)
            {
                portSettings += "M,";
            }
            else if (connData.Parity == Parity.Space)
            {
                portSettings += "S,";
            }

            portSettings += connData.DataBits + ",";

            if (connData.StopBits == StopBits.One)
            {
                portSettings += "1,";
            }
            else if (connData.StopBits == StopBits.OnePointFive)
            {
                portSettings += "1.5,";
            }
            else if (connData.StopBits == StopBits.Two)
            {
                portSettings += "2,";
            }

            if (connData.FlowControl == FlowControlEnum.None)
            {
                portSettings += "N";
            }
            else if (connData.FlowControl == FlowControlEnum.XonXoff)
            {
                portSettings += "X";
            }
            else if (connData.FlowControl == FlowControlEnum.Hardware)
            {
                // Hardware flow control is written as "P".
                portSettings += "P";
            }

            return portSettings;
        }
    }
}
