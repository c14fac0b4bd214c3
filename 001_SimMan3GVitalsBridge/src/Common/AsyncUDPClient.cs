/*
 * Wraps two UDP sockets: one sends ASCII text to the endpoint given to Connect, and one is bound
 * to port 14996 on every local interface to receive. Sends and receives run asynchronously. Their
 * callbacks signal auto-reset events, which callers poll through dataHasBeenSent and
 * dataHasBeenReceived, with each poll waiting up to 40 ms. Received text builds up in a buffer
 * guarded by a lock, and dataReceived hands it out and clears it. Send and Receive only log until
 * Connect has run. A socket error while receiving rebuilds the receive socket and restarts
 * receiving.
 */
using System;
using System.Text;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace SimMan3GVitalsBridge.Common
{
    internal class AsyncUDPClient
    {
        /// <summary>
        /// Outgoing socket; broadcast is enabled only when the constructor is asked for it, and
        /// Connect fixes its peer.
        /// </summary>
        private UdpClient udpSend;
        /// <summary>
        /// Receive socket bound to recvEP; resetUDPReceive replaces it, which is why the callback
        /// ends a receive on the client carried in the state object rather than on this field.
        /// </summary>
        private UdpClient udpReceive;
        private IPEndPoint remoteEP;
        private IPEndPoint recvEP;
        private UDPState udpState;
        /// <summary>
        /// Auto-reset events: a completed send or receive sets one, and the first successful
        /// WaitOne consumes the signal, so each completion is reported to one poll only.
        /// </summary>
        private AutoResetEvent sendDone = new AutoResetEvent(false);
        private AutoResetEvent receiveDone = new AutoResetEvent(false);
        /// <summary>
        /// How long each poll of sendDone or receiveDone blocks before reporting false.
        /// </summary>
        private int timeOutMillis = 40;
        private IPAddress recvIPAddr = new IPAddress(new byte[4]);
        /// <summary>
        /// Received text, guarded by lock(this): ReceiveCallback appends to it and dataReceived
        /// drains it.
        /// </summary>
        private string responseData = "";
        /// <summary>
        /// Set by Connect and cleared by Close; Send and Receive do nothing but log while it is
        /// false.
        /// </summary>
        private bool connected = false;

        public AsyncUDPClient(bool broadcast)
        {
            udpSend = new UdpClient();
            udpSend.DontFragment = true;
            udpSend.EnableBroadcast = broadcast;
            recvEP = new IPEndPoint(IPAddress.Any, 14996);
            udpReceive = new UdpClient(recvEP);
            udpState = new UDPState(recvEP, udpReceive);
        }

        public bool dataHasBeenSent
        {
            // Returns true if a send completed since the last true result, blocking up to 40 ms to
            // find out.
            get { return EventFinished(sendDone); }
        }

        public bool dataHasBeenReceived
        {
            get { return EventFinished(receiveDone); }
        }

        public bool isConnected
        {
            get { return connected; }
        }

        public string dataReceived
        {
            get {
                // Reading and clearing under the same lock the callback uses keeps text that
                // arrives in between from being lost.
                lock (this)
                {
                    string str = responseData;
                    responseData = "";
                    return str;
                }
            }
        }

        public IPAddress receiveSource
        {
            get { return recvIPAddr; }
        }


        /// <summary>
        /// WaitOne with a timeout returns true only if the event was signalled within
        /// timeOutMillis, and resets the event when it does.
        /// </summary>
        private bool EventFinished(AutoResetEvent eventToCheck)
        {
            return eventToCheck.WaitOne(timeOutMillis);
        }

        public void Connect(IPEndPoint remoteEP)
        {
            try
            {
                this.remoteEP = remoteEP;
                udpSend.Connect(remoteEP);
                connected = true;
                Console.WriteLine("Socket connected to {0}", remoteEP.ToString());
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        /// <summary>
        /// Shuts down each direction before closing its socket; any exception on the way is
        /// ignored, so Close can be called more than once.
        /// </summary>
        public void Close()
        {
            connected = false;
            try
            {
                udpReceive.Client.Shutdown(SocketShutdown.Receive);
                udpReceive.Close();
                udpSend.Client.Shutdown(SocketShutdown.Send);
                udpSend.Close();
                Thread.Sleep(100);
            }
            catch { }
        }

        /// <summary>
        /// Closes the receive socket, binds a new one to the same endpoint with a fresh UDPState
        /// and starts receiving again; failures propagate to the caller, which logs them.
        /// </summary>
        private void resetUDPReceive()
        {
            try
            {
                udpReceive.Client.Shutdown(SocketShutdown.Receive);
                udpReceive.Close();
                Thread.Sleep(100);
                Console.WriteLine("Attempting to re-instantiate udpReceive.");
                udpReceive = new UdpClient(recvEP);
                udpState = new UDPState(recvEP, udpReceive);
                udpReceive.BeginReceive(new AsyncCallback(ReceiveCallback), udpState);
            } 
            catch { throw; }
        }

        /// <summary>
        /// Starts a single asynchronous receive; only clients built without broadcast re-arm from
        /// the callback, so a broadcast client needs a new Receive call for each datagram it
        /// expects.
        /// </summary>
        public void Receive()
        {
            try
            {
                if (connected)
                {
                    udpReceive.BeginReceive(new AsyncCallback(ReceiveCallback), udpState);
                }
                else
                {
                    Console.WriteLine("udpReceive not connected, will not receive data");
                }
            }
            catch (SocketException e)
            {
                try
                {
                    Console.WriteLine("SOCKET EXCEPTION: " + e.Message);
                    resetUDPReceive();
                }
                catch (Exception ex)
                {
                    Console.WriteLine("Failed to recover: " + ex.Message);
                }
            }
            catch (Exception e)
            {
                Console.WriteLine("OTHER EXCEPTION: " + e.Message);
            }
        }

        private void ReceiveCallback(IAsyncResult ar)
        {
            try
            {
                UDPState udpState = (UDPState)ar.AsyncState;
                UdpClient udp = (UdpClient)udpState.udpClient;
                var ep = (IPEndPoint)udpState.ipEndPoint;

                // EndReceive replaces ep with the sender's endpoint, whose address becomes
                // receiveSource.
                byte[] receivedBytes = udp.EndReceive(ar, ref ep);
                recvIPAddr = ep.Address;
                if (receivedBytes.Length > 0)
                {
                    lock (this) responseData += Encoding.ASCII.GetString(receivedBytes);
                }
                Console.WriteLine("From " + recvIPAddr.ToString() + ": " + responseData);
                
                receiveDone.Set();
                // Non-broadcast clients keep listening by re-arming on the current receive socket;
                // broadcast clients stop after one datagram.
                if (!udpSend.EnableBroadcast)
                {
                    udpReceive.BeginReceive(new AsyncCallback(ReceiveCallback), ar.AsyncState);
                }
            }
            catch (Exception e)
            {
                // Closing the socket with a receive pending ends the receive with
                // ObjectDisposedException; that and NullReferenceException end the loop quietly.
                if (e is ObjectDisposedException)
                    return;
                if (e is NullReferenceException)
                    return;
                if (e is SocketException)
                {
                    try
                    {
                        Console.WriteLine("SOCKET EXCEPTION: " + e.Message);
                        resetUDPReceive();
                    }
                    catch (Exception ex)
                    {
                        Console.WriteLine("Failed to recover: " + ex.Message);
                    }
                }
                else
                {
                    Console.WriteLine("AsyncUDPClient ReceiveCallback: " + e.ToString());
                    throw e;
                }
            } 
        }

        public void Send(string data)
        {
            if (connected)
            {
                // ASCII encoding turns any non-ASCII character into '?'; completion is reported
                // through SendCallback setting sendDone.
                byte[] sendBytes = Encoding.ASCII.GetBytes(data);
                udpSend.BeginSend(sendBytes, sendBytes.Length, new AsyncCallback(SendCallback), udpSend);
            }
            else
            {
                Console.WriteLine("udpSend not connected, " + data + " not sent.");
            }
        }

        private void SendCallback(IAsyncResult ar)
        {
            try
            {
                int bytesSent = ((UdpClient)ar.AsyncState).EndSend(ar);
                sendDone.Set();
            }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
            }
        }
    }    
}
