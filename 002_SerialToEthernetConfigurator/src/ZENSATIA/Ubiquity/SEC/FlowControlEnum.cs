namespace ZENSATIA.Ubiquity.SEC
{
    /// <summary>
    /// Serial flow control, written to the port settings as N, X or P.
    /// </summary>
    internal enum FlowControlEnum
    {
        None,
        XonXoff,
        Hardware
    }
}
