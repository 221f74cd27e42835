namespace ZENSATIA.Ubiquity.SEC
{
    /// <summary>
    /// How serial data is carried over the network: sent to SEC as RAW, TELNET or RTELNET.
    /// </summary>
    internal enum EncapsulationEnum
    {
        RawSerial,
        DataPortConfigCtrlSignals,
        RfcTelnetExtension
    }
}
