/*
 * Thin facade over one VitalsBridgeConnection, created without starting a search, that forwards
 * search, connect and disconnect calls and exposes the server name, the connection and the
 * ethernet-only filter.
 */
namespace SimMan3GVitalsBridge.Common
{
    // controller class for VitalsBridge connections
    public class VBConnectionController : ConnectionControllerInterface
    {
        private VitalsBridgeConnection vbConn;

        public VBConnectionController()
        {
            vbConn = new VitalsBridgeConnection(false);
        }

        // search for servers if true, stop search if false
        public void searchForServers(bool search)
        {
            if (search)
            {
                vbConn.startSearchForServers();
            }
            else
            {
                vbConn.stopSearchForServers();
            }
        }

        // connect to server given server name
        public void connect(string serverName)
        {
            // Exceptions, including ConnectionException from a failed association, reach the
            // caller unchanged.
            try
            {
                vbConn.connect(serverName);
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Whatever connType is passed, the single VitalsBridge connection is disconnected.
        /// </summary>
        public void disconnect(ConnectionType connType)
        {
            vbConn.disconnect();
        }

        public string server
        {
            get { return vbConn.server; }
        }

        public VitalsBridgeConnection connection
        {
            get { return vbConn; }
        }

        /// <summary>
        /// Write-only; it affects network replies parsed from the next timer tick on.
        /// </summary>
        public bool ethernetConnectionOnly
        {
            set { vbConn.ethernetConnectionOnly = value; }
        }
    }
}
