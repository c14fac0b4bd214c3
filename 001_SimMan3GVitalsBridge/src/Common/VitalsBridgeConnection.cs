/*
 * Finds VitalsBridge servers on the local IPv4 networks over UDP port 14996 and associates with
 * one of them. instantiate builds one broadcast client for each local IPv4 address, paired by list
 * index with a subnet broadcast address and with a reply buffer in vbResponses. Each
 * updateServerList round sends the search messages through every client. It then reassembles reply
 * fragments for each client, extracts complete replies that end in '@', records unseen servers at
 * the front of respondingIPList and raises the list-update event. attemptConnect sends an
 * association request to one chosen server and keeps its details, which serverInfo then exposes.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace SimMan3GVitalsBridge.Common
{
    public class VitalsBridgeConnection : Connection
    {
        private IPEndPoint groupEP = new IPEndPoint(IPAddress.Any, 14996);

        /// <summary>
        /// Parallel to udpBroadcastIPsList: the client at index i broadcasts to the address at
        /// index i, and its reply fragments collect in vbResponses[i].
        /// </summary>
        private List<AsyncUDPClient> udpBroadcastList;
        private List<IPAddress> udpBroadcastIPsList;

        /// <summary>
        /// Discovered servers, newest first, with no two entries sharing the same ToString text.
        /// </summary>
        private List<VitalsBridgeConnectionInfo> respondingIPList;

        /// <summary>
        /// Five slots are prefilled with empty strings so fragments can be appended by client index
        /// straight away; instantiate adds one for each client beyond them.
        /// </summary>
        private List<string> vbResponses = new List<string>(5);

        /// <summary>
        /// Stays null until attemptConnect receives a valid association reply.
        /// </summary>
        private VitalsBridgeConnectionInfo vitalsBridgeServerInfo;
        /// <summary>
        /// Set through ethernetConnectionOnly; when true, parsing keeps only replies of type "e".
        /// </summary>
        private bool ethConnOnly;

        public VitalsBridgeConnection(bool searchForVitalsBridgeServers) : base(searchForVitalsBridgeServers)
        {
            // The three lists start empty and are filled by instantiate, so a search needs
            // instantiate to run before the first broadcast.
            connectionType = ConnectionType.VitalsBridge;
            udpBroadcastList = new List<AsyncUDPClient>();
            udpBroadcastIPsList = new List<IPAddress>();
            respondingIPList = new List<VitalsBridgeConnectionInfo>();

            for (int i=0; i < 5; ++i)
            {
                vbResponses.Add("");
            }
        }

        private void sendBroadcastSearchForVitalsBridgeServersViaUDP()
        {
            /** 
             * Broadcast a search for "vital bridge server"s on the network
             * via UDP port (14996).  The search message to broadcast (bcast_msg)
             * is "[ID]VitalsBridge v1.1@".
             * workaround: for now, try the 1.1, 2.0 and 2.2 messages
             * */
            String bcast_msg_1_1 = "[ID]VitalsBridge v1.1@"; 
            String bcast_msg_2_0 = "[ID]VitalsBridge v2.0@";
            String bcast_msg_2_2 = "[ID]VitalsBridge v2.2@";

            // Each client connects lazily to its paired broadcast address on the first round, and
            // stays connected for later rounds.
            for (int i = 0; i < udpBroadcastList.Count; ++i)
            {
                if (!udpBroadcastList[i].isConnected)
                {
                    udpBroadcastList[i].Connect(new IPEndPoint(udpBroadcastIPsList[i], 14996));
                }

                // All three version queries go out every round, so a server answering any one of
                // these versions can reply.
                udpBroadcastList[i].Send(bcast_msg_1_1);
                udpBroadcastList[i].Send(bcast_msg_2_0);
                udpBroadcastList[i].Send(bcast_msg_2_2);
                // A receive is armed only when sending succeeded; parseBroadcastResponses later
                // reads the result through dataHasBeenReceived.
                if (udpBroadcastList[i].dataHasBeenSent)
                {
                    udpBroadcastList[i].Receive();
                }
                else
                {
                    String err_str = "Cannot broadcast message " + bcast_msg_2_2 + " to " + udpBroadcastIPsList [i]. ToString() + ", port 14996";
                    Console.WriteLine(err_str);
                }
            }
        }

        /// <summary>
        /// Counts non-overlapping matches, because the search resumes after each whole match:
        /// "aaaa" with pattern "aa" gives 2.
        /// </summary>
        public static int CountStringOccurrences(String text, String pattern)
        {
            // Count the number of occurrences of the string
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
        /// Returns true when at least one well-formed reply passed the Ethernet filter this round,
        /// even if that server was already listed.
        /// </summary>
        private bool parseBroadcastResponses()
        {
            bool newResponse = false;
            // Replies carry a lower-case "[id]" tag, while the search messages use "[ID]".
            // Checking for the upper-case text lets echoed search traffic be told apart from
            // replies.
            String idString = "[id]VitalsBridge v1.";
            String idString2 = "[id]VitalsBridge v2.";
            String idCapsString = "[ID]VitalsBridge v";

            for (int i = 0; i < udpBroadcastList.Count; ++i)
            {
                AsyncUDPClient socket = udpBroadcastList[i];
                // A client with nothing received is skipped, and its buffer keeps any partial
                // reply for a later round.
                if (socket.dataHasBeenReceived)
                {
                    String response = socket.dataReceived;
                    //If there is no response, or an unknown response, it is not a
                    //      valid vitals bridge server

                    // Add new response fragment
                    if (! response.Contains(idCapsString))
                    {
                        // Fragments are appended in arrival order, so a reply split across
                        // datagrams is rebuilt here. The buffer is parsed even when nothing new
                        // was appended, so a reply left over from an earlier round can still be
                        // extracted.
                        vbResponses[i] += response;
                        System.Console.WriteLine("vbResponses[" + i + "]: " + vbResponses[i]);
                    }

                    try
                    {
                        // Is it of a form like VBRESPONSE:e:203.0.113.36@?
                        if ((vbResponses[i].Contains(idString) ||
                             vbResponses[i].Contains(idString2))
                            && (vbResponses[i].Contains('@')))
                        {
                            // A v1 tag takes precedence over a v2 tag when the buffer holds both.
                            String idTag = idString2;
                            if (vbResponses[i].Contains(idString))
                                idTag = idString;
                            // The first '@' and the last tag before it are used, so a stale partial
                            // reply before a complete one is skipped and a second complete reply
                            // stays for the next round.
                            int fragIndex = vbResponses[i].IndexOf('@');
                            int idIndex = vbResponses[i].LastIndexOf(idTag, fragIndex);
                            // Guards against an '@' that comes before the tag. If the tag is
                            // missing before the '@', LastIndexOf returns -1, and Substring then
                            // throws into the catch below, which clears the buffer.
                            if (fragIndex > idIndex) // End after start
                            {
                                // Extract broken out response and the remaining fragment
                                String vbResponse = vbResponses[i].Substring(idIndex, (fragIndex-idIndex+1));
                                System.Console.WriteLine("VB Response Found: " + vbResponse);
                                String remainder = "";
                                if (idIndex > 0)
                                    remainder = vbResponses[i].Substring(0, idIndex);
                                if (vbResponses[i].Length > fragIndex)
                                    remainder += vbResponses[i].Substring(fragIndex + 1);

                                vbResponses[i] = remainder;
                                System.Console.WriteLine("Remaining vbResponses[" + i + "]: " + vbResponses[i]);

                                // VBRESPONSE:w:10.0.1.108
                                String[] parts = vbResponse.Split(':');
                                // A reply must be exactly tag:type:address. Any other shape is
                                // dropped, although it has already been removed from the buffer.
                                if (parts.Length == 3)
                                {
                                    String responseIP = "";
                                    String responseType = "";
                                    // A type code other than "w" or "e" leaves responseType empty.
                                    // Such a reply is rejected when ethConnOnly is set and
                                    // accepted otherwise.
                                    if (parts[1].Equals("w"))
                                    {
                                        responseType = "Wifi";
                                    }
                                    else if (parts[1].Equals("e"))
                                    {
                                        responseType = "Eth";
                                    }

                                    responseIP = parts[2].TrimEnd('@');

                                    if ((ethConnOnly && responseType.Equals("Eth")) || !ethConnOnly)
                                    {
                                        // The entry records the sender's endpoint as seen by the
                                        // socket, together with the address and link type the
                                        // server reported in its reply.
                                        VitalsBridgeConnectionInfo clientConnectionInfo = new VitalsBridgeConnectionInfo(((IPEndPoint)socket.receiveSource), responseIP, responseType);

                                        //Check if the ip and port of the responding server is in there (duplicate)
                                        bool clientExists = false;
                                        foreach (VitalsBridgeConnectionInfo client in respondingIPList)
                                        {
                                            if (client.ToString().Equals(clientConnectionInfo.ToString()))
                                            {
                                                clientExists = true;
                                                break;
                                            }
                                        }

                                        if (!clientExists)
                                        {
                                            // Inserting at index 0 keeps the most recently found
                                            // server first in getServerNameList.
                                            respondingIPList.Insert(0, clientConnectionInfo);
                                        }
                                        newResponse = true;
                                    }
                                }
                            }
                        }
                    }
                    catch(Exception ex)
                    {
                        // Any parsing exception discards this client's whole buffer, so one
                        // malformed reply cannot block later ones.
                        System.Console.WriteLine("Error: " + ex.Message);
                        vbResponses[i] = "";
                    }

                    // Buffers longer than 120 characters are dropped, so stray data that never
                    // forms a reply cannot grow without bound.
                    if (vbResponses[i].Length > 120)
                        vbResponses[i] = "";
                }
            }

            return newResponse;
        }

        protected override void updateServerList()
        {
            // Parsing runs straight after sending, so it sees whatever the clients hold at that
            // moment. Replies that arrive later are picked up on a later round.
            sendBroadcastSearchForVitalsBridgeServersViaUDP();
            bool newResponse = parseBroadcastResponses();

            if (newResponse)
            {
                // The event is raised only when parsing found a reply, and not on rounds where
                // nothing arrived.
                fireServerListUpdateEvent();
            }
        }

        /**
         * Creates a list of ip-addresses that can be used to search for
         * vitals bridge servers on the network
         */ 
        protected override void instantiate()
        {
            //sometime we call updateServerList multiple times,
            //and it will instantiate and create VitalsBridgeConnectionInfo multiple times
            respondingIPList.Clear();
            // Clearing the client lists here leaves any earlier clients unclosed.
            // stopSearchForServers is the method that closes them.
            udpBroadcastList.Clear();
            udpBroadcastIPsList.Clear();

            try
            {
                IPHostEntry hostEntry = Dns.GetHostEntry(Dns.GetHostName());
                foreach (IPAddress localAddr in hostEntry.AddressList)
                {
                    if (localAddr.AddressFamily == AddressFamily.InterNetwork)
                    {
                        // The broadcast address is formed by setting the last octet to 255, so
                        // a.b.c.d becomes a.b.c.255.
                        byte[] addrBytes = localAddr.GetAddressBytes();
                        if (addrBytes.Length == 4)
                        {
                            addrBytes[3] = 255;
                        }
                        IPAddress broadcastAddr = new IPAddress(addrBytes);
                        Console.WriteLine("Broadcast to: " + broadcastAddr.ToString());
                        udpBroadcastIPsList.Add(broadcastAddr);
                        AsyncUDPClient broadcastClient = new AsyncUDPClient(true);
                        udpBroadcastList.Add(broadcastClient);
                        // vbResponses only grows and is never trimmed, so it always has a slot for
                        // every client index.
                        if (vbResponses.Count < udpBroadcastList.Count)
                            vbResponses.Add("");
                    }
                }
            }
            catch (Exception ex)
            {
                // A lookup failure is only logged. Clients added before the failure stay in place,
                // and the search continues with them.
                Console.WriteLine(ex.ToString());
            }
        }

        protected override void attemptConnect(String serverStr)
        {
            char[] splitCharacters = {':'};
            // Accepted forms are "ID:IP" and "Type:ID:IP". In the two-part form the type is left
            // empty.
            string[] serverSplit = serverStr.Split(splitCharacters);
            IPAddress requestedIP = null;
            String requestedType = "";
            String requestedID = "";
            String requestedIPStr = "";
            if (serverSplit.Length == 2)
            {
                requestedType = "";
                requestedID = serverSplit[0];
                requestedIPStr = serverSplit[1];
            }
            else if (serverSplit.Length == 3)
            {
                requestedType = serverSplit[0];
                requestedID = serverSplit[1];
                requestedIPStr = serverSplit[2];
            }
            else
            {
                throw new ConnectionException("Invalid server string");
            }

            if (IPAddress.TryParse(requestedIPStr, out requestedIP))
            {
                //We found the ip to the server, then send an association request
                IPEndPoint serverEndPoint = new IPEndPoint(requestedIP, 14996);
                AsyncUDPClient assocClient = new AsyncUDPClient(false);
                assocClient.Connect(serverEndPoint);
                // The association request is "[ASSOC]" followed by the ID and '@', sent straight
                // to the server's address instead of a broadcast address.
                assocClient.Send("[ASSOC]" + requestedID + "@");
                if (assocClient.dataHasBeenSent)
                {
                    assocClient.Receive();

                    int waitCount = 0;
                    // Polls every 100 ms. The condition stops incrementing once data arrives, so
                    // waitCount reaches 10 only after nine fruitless sleeps, about 0.9 seconds.
                    while (!assocClient.dataHasBeenReceived && ++waitCount < 10)
                    {
                        Console.WriteLine("Waiting for [assoc] response from " + serverEndPoint.ToString() + ", attempt " + waitCount);
                        Thread.Sleep(100);
                    }
                    if (waitCount >= 10)
                    {
                        assocClient.Close();
                        throw new ConnectionException("Timeout: no response to association request for device " + serverEndPoint.ToString());
                    }

                    String response = assocClient.dataReceived;

                    // Only a reply starting with the lower-case "[assoc]" counts as acceptance;
                    // any other text fails the connection.
                    if (response.StartsWith("[assoc]"))
                    {
                        vitalsBridgeServerInfo = new VitalsBridgeConnectionInfo
                            (serverEndPoint.Address, requestedID, requestedType);
                        Console.WriteLine("Now associated with VitalsBridge " + serverStr);
                    }
                    else
                    {
                        assocClient.Close();
                        throw new ConnectionException("Invalid response from " + serverEndPoint.ToString()
                            + ": " + response);
                    }

                    // The association client is closed on every path once its single exchange is
                    // over.
                    assocClient.Close();
                }
                else
                {
                    assocClient.Close();
                    throw new ConnectionException("No [assoc] response received from " + serverEndPoint.ToString());
                }
            }
            else
            {
                throw new ConnectionException("Cannot associate with VitalsBridge " + serverStr + " (bad ip address)");
            }
        }

        protected override void attemptDisconnect()
        {
            try
            {
                // Clears the discovered servers and closes the broadcast clients. The client list
                // itself is kept, while stopSearchForServers also empties it.
                respondingIPList.Clear();
                foreach (AsyncUDPClient client in udpBroadcastList)
                {
                    client.Close();
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("VitalsBridgeConnection::attemptDisconnect: " + ex.Message);
            }
        }

        public override void stopSearchForServers()
        {
            // The base class runs its own stop logic before the sockets are closed and dropped
            // here.
            base.stopSearchForServers();

            foreach (AsyncUDPClient client in udpBroadcastList)
            {
                client.Close();
            }
            udpBroadcastList.Clear();
        }

        public override List<String> getServerNameList()
        {
            List<String> serverList = new List<String>(respondingIPList.Count);
            foreach (VitalsBridgeConnectionInfo server in respondingIPList)
            {
                // Names come from each entry's ToString, so their order matches respondingIPList,
                // newest first.
                serverList.Add(server.ToString());
            }

            return serverList;
        }

        public VitalsBridgeConnectionInfo serverInfo
        {
            get
            {
                return vitalsBridgeServerInfo;
            }
        }

        /// <summary>
        /// Write-only; the new value takes effect on the next parseBroadcastResponses run, and
        /// servers already listed are not removed.
        /// </summary>
        public bool ethernetConnectionOnly
        {
            set
            {
                ethConnOnly = value;
            }
        }
    }
}
