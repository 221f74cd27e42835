namespace ZENSATIA.Ubiquity.SEC
{
    /// <summary>
    /// Whether the connection listens for the remote side (Server) or connects to it (Client).
    /// </summary>
    internal enum RoleEnum
    {
        Server,
        Client
    }
}
