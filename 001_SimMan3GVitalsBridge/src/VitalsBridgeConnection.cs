/*
 * Finds VitalsBridge devices over serial ports and UDP broadcast, keeps a list of those that
 * answer and associates with one chosen by name. On each timer tick updateResponderList probes
 * every open serial port with three identification messages, broadcasts the same messages on each
 * local IPv4 subnet, then parses network replies and raises the server-list event when a device
 * answered. instantiate, run when a search starts, rebuilds the broadcast clients and closes the
 * serial ports, so they are reopened on the next probe. attemptConnect parses a colon-separated
 * server string and runs an "[ASSOC]" handshake over serial or UDP, keeping the result in
 * serverInfo.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.IO.Ports;
using SimMan3GVitalsBridge.Common;

namespace SimMan3GVitalsBridge
{
    public class VitalsBridgeConnection : Connection
    {
        /// <summary>
        /// Parallel to udpBroadcastIPsList: client i sends to broadcast address i.
        /// </summary>
        List<AsyncUDPClient> udpBroadcastList;
        List<IPAddress> udpBroadcastIPsList;
        /// <summary>
        /// Opened lazily when empty and emptied by closeAvailableComPorts.
        /// </summary>
        List<SerialPort> serialPorts;
        /// <summary>
        /// Devices that answered, newest first, with no two entries sharing a string form.
        /// </summary>
        List<VitalsBridgeConnectionInfo> respondingVBList;
        /// <summary>
        /// Set only after a successful association handshake.
        /// </summary>
        VitalsBridgeConnectionInfo vitalsBridgeServerInfo;
        IPEndPoint groupEP = new IPEndPoint(IPAddress.Any, 14996);
        /// <summary>
        /// Keeps one text buffer per broadcast client, matched by index to udpBroadcastList; it
        /// starts with 5 slots, and instantiate adds one for each client beyond them.
        /// </summary>
        List<String> vbNetResponses = new List<String>(5);
        /// <summary>
        /// Each search sends all three probes; devices answer with a lowercase "[id]VitalsBridge
        /// v1." or "v2." reply that parseDataResponse extracts.
        /// </summary>
        string broadcastMsg1pt1 = "[ID]VitalsBridge v1.1@";     // check for VitalsBridge SMs at v1.1
        string broadcastMsgOld = "[ID]VitalsBridge v2.0@";      // check for VitalsBridge SMs at v2.0
        string broadcastMsg = "[ID]VitalsBridge v2.2@";         // check for VitalsBridge SMs at v2.2
        /// <summary>
        /// When true, network replies reporting Wifi are not added to the responder list.
        /// </summary>
        bool ethConnOnly;

        public VitalsBridgeConnection(bool searchForVitalsBridgeServers)
            : base(searchForVitalsBridgeServers)
        {
            connectionType = ConnectionType.VitalsBridge;
            udpBroadcastList = new List<AsyncUDPClient>();
            udpBroadcastIPsList = new List<IPAddress>();
            serialPorts = new List<SerialPort>();
            respondingVBList = new List<VitalsBridgeConnectionInfo>();
            // Seeds the per-client buffers that the doc comment above describes.
            for (int i = 0; i < 5; ++i)
            {
                vbNetResponses.Add("");
            }
        }

        /// <summary>
        /// Tries every port name the system reports at 57600 baud with 100 ms timeouts; ports that
        /// open are kept, and a failing port is closed if open and logged while the loop moves on.
        /// </summary>
        private void openAvailableComPorts()
        {
            SerialPort _serialPort = null;
            string[] availablePortNames = SerialPort.GetPortNames();

            if (availablePortNames.Count() > 0)
            {
                foreach (string s in availablePortNames)
                {
                    Console.Write("Attempting to open Serial Port " + s + "... ");
                    try
                    {
                        _serialPort = new SerialPort(s, 57600);
                        _serialPort.ReadTimeout = 100;
                        _serialPort.WriteTimeout = 100;

                        _serialPort.Open();
                        System.Threading.Thread.Sleep(50);

                        if (_serialPort.IsOpen)
                        {
                            serialPorts.Add(_serialPort);
                            Console.WriteLine("success");
                        }
                    }
                    catch (Exception e)
                    {
                        if (_serialPort != null && _serialPort.IsOpen == true)
                            _serialPort.Close();
                        Console.WriteLine("failed: " + e.Message);
                    }
                }
            }
        }

        private void closeAvailableComPorts()
        {
            foreach (SerialPort sp in serialPorts)
            {
                if (sp.IsOpen)
                    sp.Close();
            }
            serialPorts.Clear();
        }

        /// <summary>
        /// Opens ports only when none are held, so ports stay open across ticks until
        /// closeAvailableComPorts runs. Each port gets the probes in turn; a reply that times out
        /// throws, is logged, and the next probe is tried. The first reply parsed as Serial records
        /// the port name and stops probing that port. Returns true if any port answered, even with
        /// a device already listed.
        /// </summary>
        private bool searchForVitalsBridgeDevicesOnComPorts()
        {
            if (serialPorts.Count == 0)
            { openAvailableComPorts(); }

            bool newServersFound = false;

            foreach (SerialPort sp in serialPorts)
            {
                try
                {
                    if (sp.IsOpen)
                    {
                        Console.WriteLine("Attempting to identify a VitalsBridge on " + sp.PortName);
                        // Newest probe first: v2.2, then v1.1, then v2.0.
                        String[] portBroadcastArray = new String[] { broadcastMsg, broadcastMsg1pt1, broadcastMsgOld };
                        VitalsBridgeIDResponse vbSer;

                        foreach (String bcMsg in portBroadcastArray)
                        {
                            try
                            {
                                Console.WriteLine(sp.PortName + ": " + bcMsg);
                                sp.WriteLine(bcMsg);
                                string readLine = sp.ReadLine();
                                vbSer = parseDataResponse(ref readLine);
                                // Replies that parse as Wifi, Eth or Unknown are skipped on
                                // serial, and the next probe is tried.
                                if (vbSer.source.Equals(VitalsBridgeCommType.Serial))
                                {
                                    vbSer.comPortName = sp.PortName;
                                    updateRespondingVBList(vbSer);
                                    Console.WriteLine("VitalsBridge found on " + vbSer.comPortName + "\r\n");
                                    newServersFound = true;
                                    break;
                                }
                            }
                            catch (Exception e1)
                            {
                                Console.WriteLine("Cannot comm over port " + sp.PortName + ": " + e1.Message);
                            }
                        }
                    }
                }
                catch (Exception e2)
                {
                    Console.WriteLine("Cannot communicate over port " + sp.PortName + ": " + e2.Message); 
                }
            }
            return newServersFound;
        }

        /// <summary>
        /// Connects each broadcast client to its subnet address on port 14996 on first use, then
        /// sends all three probes. dataHasBeenSent waits up to 40 ms and consumes a single
        /// completion signal. Only when it reports true does a receive start, and a broadcast
        /// client then captures one datagram.
        /// </summary>
        private void searchForVitalsBridgeDevicesOnNetwork()
        {
            for (int i = 0; i < udpBroadcastList.Count; ++i)
            {
                if (!udpBroadcastList[i].isConnected)
                {
                    udpBroadcastList[i].Connect(new IPEndPoint(udpBroadcastIPsList[i], 14996));
                }
                udpBroadcastList[i].Send(broadcastMsg1pt1);
                udpBroadcastList[i].Send(broadcastMsgOld);
                udpBroadcastList[i].Send(broadcastMsg);
                if (udpBroadcastList[i].dataHasBeenSent)
                {
                    udpBroadcastList[i].Receive();
                }
                else
                {
                    Console.WriteLine("Cannot broadcast message " + broadcastMsg + " to " + udpBroadcastIPsList[i].ToString() + ", port 14996");
                }
            }
        }

        /// <summary>
        /// Counts non-overlapping matches by jumping past each one; for "aaaa" and "aa" it finds
        /// index 0, jumps to 2, finds index 2, jumps to 4 and stops at 2.
        /// </summary>
        public static int CountStringOccurrences(string text, string pattern)
        {
            // Loop through all instances of the string 'pattern'.
            int count = 0;
            int i = 0;
            while ((i = text.IndexOf(pattern, i)) != -1)
            {
                i += pattern.Length;
                count++;
            }
            return count;
        }

        /// <summary>
        /// Cuts one ID reply out of the buffer and returns the leftover text through the ref
        /// argument. For "xx[id]VitalsBridge v2.2:e:Lab1@yy" the ID is "[id]VitalsBridge
        /// v2.2:e:Lab1@", the buffer becomes "xxyy", and splitting on ':' gives type "e" (Eth) and
        /// name "Lab1". Serial results carry a placeholder port name and others IPAddress.None,
        /// which callers replace. Any exception yields an Unknown result.
        /// </summary>
        private VitalsBridgeIDResponse parseDataResponse(ref string dataRecvd)
        {
            try
            {
                string vbPrefix10 = "[id]VitalsBridge v1.";
                string vbPrefix = "[id]VitalsBridge v2.";

                VitalsBridgeCommType vbcType = VitalsBridgeCommType.Unknown;
                string vbName = "";
                Console.WriteLine("recv: " + dataRecvd);
                if ((dataRecvd.Contains(vbPrefix10) || dataRecvd.Contains(vbPrefix)) && dataRecvd.Contains('@'))
                {
                    // A v1 prefix anywhere in the buffer takes precedence over a v2 one.
                    if (dataRecvd.Contains(vbPrefix10))
                        vbPrefix = vbPrefix10;
                    int startOfId = dataRecvd.LastIndexOf(vbPrefix);
                    int endOfId = dataRecvd.IndexOf('@');
                    // The ID runs from the last prefix to the first '@'; if that '@' comes before
                    // the prefix, the buffer is left as it was and the result is Unknown.
                    if (endOfId > startOfId)
                    {
                        string idStr = dataRecvd.Substring(startOfId, endOfId - startOfId + 1);
                        Console.WriteLine("VB Response Found: " + idStr);
                        string remainingStr = "";
                        if (startOfId > 0)
                            remainingStr = dataRecvd.Substring(0, startOfId);
                        // endOfId is an index into the string, so this always holds; the tail
                        // after '@' may be empty.
                        if (dataRecvd.Length > endOfId)
                            remainingStr += dataRecvd.Substring(endOfId + 1);
                        // The leftover text goes back to the caller's buffer.
                        dataRecvd = remainingStr;

                        Console.WriteLine("Remaining data responses: " + dataRecvd);

                        string[] tokens = idStr.Split(':');
                        // With any other token count the ID has still been removed from the
                        // buffer, but the type stays Unknown.
                        if (tokens.Length == 3)
                        {
                            if (tokens[1].Equals("w"))
                                vbcType = VitalsBridgeCommType.Wifi;
                            else if (tokens[1].Equals("e"))
                                vbcType = VitalsBridgeCommType.Eth;
                            else if (tokens[1].Equals("s"))
                                vbcType = VitalsBridgeCommType.Serial;

                            vbName = tokens[2].TrimEnd('@');   // strip character from string
                        }
                    }
                }
                if (vbcType.Equals(VitalsBridgeCommType.Serial))
                    return new VitalsBridgeIDResponse(vbcType, vbName, "ComPort TBD");
                else
                    return new VitalsBridgeIDResponse(vbcType, vbName, IPAddress.None);
            }
            catch (Exception e)
            {
                Console.WriteLine("Error: " + e.Message);
                return new VitalsBridgeIDResponse(VitalsBridgeCommType.Unknown, "", IPAddress.None);
            }

        }
        
        /// <summary>
        /// Network devices are keyed by IP address and serial ones by port name. A new entry goes
        /// to the front of the list. The method returns true for every known source, already listed
        /// or not, so callers report an update whenever a device answers.
        /// </summary>
        private bool updateRespondingVBList(VitalsBridgeIDResponse response)
        {
            if (response.source != VitalsBridgeCommType.Unknown)
            {
                VitalsBridgeConnectionInfo newConnInfo;

                // add vb info to respondingVBList
                if (response.source.Equals(VitalsBridgeCommType.Eth) || response.source.Equals(VitalsBridgeCommType.Wifi))
                {
                    // network vb
                    newConnInfo = new VitalsBridgeConnectionInfo(response.ipAddress, response.name, response.source);
                }
                else
                {
                    // serial vb
                    newConnInfo = new VitalsBridgeConnectionInfo(response.comPortName, response.name, response.source);
                }

                // before adding to resulting list, check to see if it's already in there! (by name)
                bool alreadyListed = false;
                foreach (VitalsBridgeConnectionInfo vbci in respondingVBList)
                {
                    // Entries are treated as duplicates when their string forms match.
                    if (vbci.ToString().Equals(newConnInfo.ToString()))
                    {
                        alreadyListed = true;
                        break;
                    }
                }
                if (!alreadyListed)
                    respondingVBList.Insert(0, newConnInfo);

                return true;
            }
            return false;
        }

        /// <summary>
        /// For each client whose receive signalled within its 40 ms poll, drains the received text.
        /// Text containing the uppercase probe prefix is dropped whole. Other text is appended to
        /// that client's buffer; one ID is parsed out and the rest stays for later ticks. Depends
        /// on instantiate giving every client index a buffer.
        /// </summary>
        private bool parseNetworkBroadcastResponses()
        {
            bool newServersFound = false;

            string vbPrefix = "[ID]VitalsBridge v";
            for (int i = 0; i < udpBroadcastList.Count; ++i)
            {
                AsyncUDPClient client = udpBroadcastList[i];
                if (client.dataHasBeenReceived)
                {
                    string dataReceived = client.dataReceived;
                    if (!dataReceived.Contains(vbPrefix))
                    {
                        // store current response up to 120 chars
                        vbNetResponses[i] += dataReceived;
                        Console.WriteLine("Network vbResponses[" + i + "]: " + vbNetResponses[i]);

                        // try to parse that response
                        // (note that vb replies with "[id]" and broadcast pings with "[ID]")
                        string responses = vbNetResponses[i];
                        VitalsBridgeIDResponse response = parseDataResponse(ref responses);
                        vbNetResponses[i] = responses;
                        // The sender of the latest datagram replaces the IPAddress.None
                        // placeholder.
                        response.ipAddress = client.receiveSource;
                        
                        if (ethConnOnly)
                        {
                            // Only Eth and Serial pass; Unknown would add nothing anyway.
                            if (response.source.Equals(VitalsBridgeCommType.Eth) || response.source.Equals(VitalsBridgeCommType.Serial))
                                newServersFound |= updateRespondingVBList(response);
                        }
                        else
                        {
                            newServersFound |= updateRespondingVBList(response);
                        }

                        // Clearing past 120 characters keeps text that never parses from growing
                        // without limit.
                        if (vbNetResponses[i].Length > 120)
                            vbNetResponses[i] = "";
                    }
                }
            }
            return newServersFound;
        }

        /// <summary>
        /// Runs on each 500 ms tick. A network reply that arrives after its 40 ms poll leaves its
        /// event set, so the next tick picks it up.
        /// </summary>
        protected override void updateResponderList()
        {
            //-- check for serial connections --//
            bool serialSearchResult = searchForVitalsBridgeDevicesOnComPorts();

            //-- check for network connections --//
            searchForVitalsBridgeDevicesOnNetwork();

            // The non-short-circuit | always parses network replies, whatever the serial result.
            if (parseNetworkBroadcastResponses() | serialSearchResult)
            {
                fireServerListUpdateEvent();
            }
        }

        protected override void instantiate()
        {
            respondingVBList.Clear();
            udpBroadcastList.Clear();
            udpBroadcastIPsList.Clear();

            //-- check for serial connections --//
            try
            {
                closeAvailableComPorts();

                // 1. get a list of my ip addresses
                IPAddress[] ipAddrList = Dns.GetHostEntry(Dns.GetHostName()).AddressList;
                foreach (IPAddress addr in ipAddrList)
                {
                    // 2. for each IPv4 address, fill in the last byte with 255, broadcast on it
                    if (addr.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork)
                    {
                        byte[] bytes = addr.GetAddressBytes();
                        if (bytes.Length == 4)
                            bytes[3] = 255;
                        IPAddress broadcast = new IPAddress(bytes);
                        Console.WriteLine("Network broadcast to: " + broadcast.ToString());
                        udpBroadcastIPsList.Add(broadcast);

                        // 3. build a list of udpClients (one for each ipv4 address)
                        AsyncUDPClient client = new AsyncUDPClient(true);
                        udpBroadcastList.Add(client);
                        if (vbNetResponses.Count < udpBroadcastList.Count)
                            vbNetResponses.Add("");
                    }
                }
            }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
            }
        }

        protected override void attemptConnect(string serverStr)
        {
            string[] tokens = serverStr.Split(':');
            IPAddress vbAddr = null;
            VitalsBridgeCommType vbType = VitalsBridgeCommType.Unknown;
            string vbName = "";
            string vbPortOrIP = "";

            if (tokens.Length == 2)
            {
                vbName = tokens[0];
                vbPortOrIP = tokens[1];
            }
            else if (tokens.Length == 3)
            {
                if (tokens[0].Equals("Eth"))
                    vbType = VitalsBridgeCommType.Eth;
                else if (tokens[0].Equals("Wifi"))
                    vbType = VitalsBridgeCommType.Wifi;
                else if (tokens[0].Equals("Serial"))
                    vbType = VitalsBridgeCommType.Serial;

                vbName = tokens[1];
                vbPortOrIP = tokens[2];
            }
            else throw new ConnectionException("Invalid server string");

            // Serial handshake at 57600 baud with 500 ms timeouts. It writes "[ASSOC]name@" and
            // needs a line starting with "[assoc]". Every failure, a read timeout included, closes
            // the port and is rethrown as ConnectionException.
            if (vbType.Equals(VitalsBridgeCommType.Serial))
            {
                SerialPort sp = null;
                try
                {
                    sp = new SerialPort(vbPortOrIP, 57600);
                    sp.ReadTimeout = 500;
                    sp.WriteTimeout = 500;

                    sp.Open();
                    System.Threading.Thread.Sleep(100);

                    if (sp.IsOpen)
                    {
                        sp.WriteLine("[ASSOC]" + vbName + "@");
                        // Without an "[assoc]" reply the association fails and the port is closed.
                        if (sp.ReadLine().StartsWith("[assoc]"))
                        {
                            vitalsBridgeServerInfo = new VitalsBridgeConnectionInfo(vbPortOrIP, vbName, vbType);
                            Console.WriteLine("Now associated with VitalsBridge " + vbName + " on " + vbPortOrIP);
                        }
                        else throw new ConnectionException("Invalid response to the association request");
                    }
                    sp.Close();
                }
                catch (Exception sp_ex)
                {
                    if (sp != null && sp.IsOpen)
                        sp.Close();
                    throw new ConnectionException("Cannot open serial port or communicate over " + vbPortOrIP + ": " + sp_ex.Message);
                }
            }
            else if (vbType.Equals(VitalsBridgeCommType.Eth) || vbType.Equals(VitalsBridgeCommType.Wifi))
            {
                // ethernet or wifi
                if (IPAddress.TryParse(vbPortOrIP, out vbAddr))
                {
                    IPEndPoint remoteEP = new IPEndPoint(vbAddr, 14996);
                    // Built without broadcast, so its receive callback keeps re-arming itself.
                    AsyncUDPClient udp = new AsyncUDPClient(false);
                    udp.Connect(remoteEP);
                    udp.Send("[ASSOC]" + vbName + "@");
                    // Waits up to 40 ms for the association request to finish sending.
                    if (udp.dataHasBeenSent)
                    {
                        udp.Receive();

                        int waitCount = 0;
                        // Each check blocks up to 40 ms and each failed check up to the ninth is
                        // followed by a 100 ms sleep, so with no reply the loop ends with
                        // waitCount 10 after about 10 × 40 + 9 × 100 = 1300 ms; a reply seen on
                        // the last check leaves waitCount at 9.
                        while (!udp.dataHasBeenReceived && (++waitCount < 10))
                        {
                            Console.WriteLine("Waiting for [assoc] response from " + remoteEP.ToString() + ", attempt " + waitCount);
                            System.Threading.Thread.Sleep(100);                        
                        }

                        if (waitCount >= 10)
                        {
                            udp.Close();
                            throw new ConnectionException("Timeout: no response to association request for device " + remoteEP.ToString());
                        }
                        else
                        {
                            string recvStr = udp.dataReceived;
                            // The drained reply must begin with lowercase "[assoc]".
                            if (recvStr.StartsWith("[assoc]"))
                            {
                                vitalsBridgeServerInfo = new VitalsBridgeConnectionInfo(remoteEP.Address, vbName, vbType);
                                Console.WriteLine("Now associated with VitalsBridge " + serverStr);
                            }
                            else
                            {
                                udp.Close();
                                throw new ConnectionException("Invalid response from " + remoteEP.ToString() + ": " + recvStr);
                            }
                        }
                        // Not reached when a ConnectionException is thrown above; each throw
                        // closes the client first.
                        udp.Close();
                    }
                    else
                    {
                        udp.Close();
                        throw new ConnectionException("No [assoc] response received from " + remoteEP.ToString());
                    }
                }
                else
                {
                    throw new ConnectionException("Cannot associate with VitalsBridge " + serverStr + " (bad ip address)");
                }
            }
        }

        /// <summary>
        /// Clears responders, closes each broadcast client, which stays in the list until
        /// instantiate clears it, and closes serial ports. serverInfo keeps the last associated
        /// device. Errors are logged rather than thrown.
        /// </summary>
        protected override void attemptDisconnect()
        {
            try
            {
                respondingVBList.Clear();

                foreach (AsyncUDPClient udp in udpBroadcastList)
                {
                    udp.Close();
                }
                closeAvailableComPorts();
            }
            catch (Exception e)
            {
                Console.WriteLine("VitalsBridgeConnection::attemptDisconnect: " + e.Message);
            }
        }

        /// <summary>
        /// Stops the timer, then closes ports and broadcast clients and empties the client list;
        /// the responder list is kept, so getServerNameList still returns what was found.
        /// </summary>
        public override void stopSearchForServers()
        {
            base.stopSearchForServers();
            try
            {
                closeAvailableComPorts();
                foreach (AsyncUDPClient udp in udpBroadcastList)
                {
                    udp.Close();
                }
                udpBroadcastList.Clear();
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
            }
        }

        /// <summary>
        /// Builds a new list of string forms in responder order, newest first; changing it does not
        /// affect the responder list.
        /// </summary>
        public override List<string> getServerNameList()
        {
            List<string> vbInfoStr = new List<string>(respondingVBList.Count);
            foreach (VitalsBridgeConnectionInfo vbi in respondingVBList)
            {
                vbInfoStr.Add(vbi.ToString());
            }
            return vbInfoStr;
        }

        public VitalsBridgeConnectionInfo serverInfo
        {
            get { return vitalsBridgeServerInfo; }
        }

        /// <summary>
        /// Write-only; read by parseNetworkBroadcastResponses on each tick.
        /// </summary>
        public bool ethernetConnectionOnly
        {
            set { ethConnOnly = value; }
        }

    }
}
