/*
 * Holds the settings for one serial-to-network connection; SECCtrl reads its role, port name,
 * network, encapsulation and serial fields to set the native connection's parameters.
 */
using System.IO.Ports;

namespace ZENSATIA.Ubiquity.SEC
{
	internal class SECConnectionData
    {
        public RoleEnum Role;
        public string PortName;
		public string ServerAddress;
		public int ServerPort;
		public EncapsulationEnum Encapsulation;
		public int NagleAlgorithm;
		public int StrictedBaudRate;
        public int BaudRate;
        public int DataBits;
        public Parity Parity;
        public StopBits StopBits;
        public FlowControlEnum FlowControl;
        public int EnableLog;
        public int LogVerbosityLevel;
    }
}
