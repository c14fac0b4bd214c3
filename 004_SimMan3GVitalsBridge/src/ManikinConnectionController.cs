/*
 * Thin controller over one ManikinConnection, created without searching for servers. It forwards
 * search start and stop, connect and disconnect, and exposes the server name and the connection.
 */
using System;
using SimMan3GVitalsBridge.Common;

namespace SimMan3GVitalsBridge
{
    public class ManikinConnectionController : ConnectionControllerInterface
    {
        private ManikinConnection mConn;

        public ManikinConnectionController()
        {
            mConn = new ManikinConnection(false);
        }

        public void searchForServers(Boolean search)
        {
            if (search) { mConn.startSearchForServers(); }
            else { mConn.stopSearchForServers(); }
        }

        public void connect(String serverName)
        {
            try { mConn.connect(serverName); }
            catch { throw; }
        }

        /// <summary>
        /// connType is not used; the single manikin connection is always disconnected.
        /// </summary>
        public void disconnect(ConnectionType connType)
        {
            mConn.disconnect();
        }

        public String server { get { return mConn.server; } }
        public ManikinConnection connection { get { return mConn; } }
    }
}
