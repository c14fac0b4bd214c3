/*
 * Pairs the endpoint and UDP client that an asynchronous receive carries as its state, so the
 * callback finishes on that socket.
 */
using System.Net;
using System.Net.Sockets;

namespace SimMan3GVitalsBridge.Common
{
    public class UDPState
    {
        public IPEndPoint ipEndPoint;
        public UdpClient udpClient;

        public UDPState(IPEndPoint ipEndPoint, UdpClient udpClient)
        {
            this.ipEndPoint = ipEndPoint;
            this.udpClient = udpClient;
        }
    }
}
