namespace SimMan3GVitalsBridge.Common
{
    /// <summary>
    /// The link a VitalsBridge was found over; Unknown (0) means no usable link.
    /// </summary>
    public enum VitalsBridgeCommType
    {
        Unknown = 0,
        Eth,
        Wifi,
        Serial
    }

    public enum ConnectionType
    {
        VitalsBridge,
        SimMan3GManikin
    }

    /// <summary>
    /// What the login dialogs ask of a connection controller.
    /// </summary>
    public interface ConnectionControllerInterface
    {
        void searchForServers(bool search);
        void connect(string serverName);
        void disconnect(ConnectionType connType);
        string server { get; }
    }
}
