/*
 * Wraps the link to one VitalsBridge, which runs over either a serial port or UDP (Ethernet or
 * Wifi), behind one send/receive API. Initialize picks the transport from the requested comm type
 * and records the result in a VitalsBridgeConnectionInfo. Send, Receive and the status properties
 * then branch on that record's commSource, not on the type first asked for. Serial results are
 * kept in the dataSent and dataRecvd fields, while UDP results are read from the AsyncUDPClient
 * each time a property is read. VitalsBridgeConnectionInfo and VitalsBridgeIDResponse hold a
 * bridge's name, its comm type, and either its address or its port name.
 */
using System;
using System.Net;
using System.IO.Ports;

namespace SimMan3GVitalsBridge.Common
{
    public class VitalsBridgeComm
    {
        private VitalsBridgeConnectionInfo connInfo;
        private SerialPort comPort;
        private AsyncUDPClient vitalsBridgeUDP;
        private IPAddress ip;
        /// <summary>
        /// Result of the last serial Send; for UDP it is overwritten from the client each time
        /// dataHasBeenSent is read.
        /// </summary>
        private bool dataSent;
        /// <summary>
        /// Starts empty, so dataHasBeenReceived reads false before any serial Receive; for UDP the
        /// dataReceived getter overwrites it.
        /// </summary>
        private string dataRecvd = "";

        /// <summary>
        /// A serial open failure does not throw out of the constructor; it leaves connectionInfo
        /// with commSource Unknown, as an unparsable address does.
        /// </summary>
        public VitalsBridgeComm(string comPortStr, int comPortBaudRate, string ipAddrStr, int udpPort, string vbNameStr, VitalsBridgeCommType vbCommType)
        {
            Initialize(comPortStr, comPortBaudRate, ipAddrStr, udpPort, vbNameStr, vbCommType);
        }

        public void Initialize(string comPortStr, int comPortBaudRate, string ipAddrStr, int udpPort, string vbNameStr, VitalsBridgeCommType vbCommType)
        {
            // The serial branch drops any UDP client first. A port that is already open is reused
            // as it is, even if the requested name or baud rate differ, and connInfo is then left
            // unchanged.
            if (vbCommType == VitalsBridgeCommType.Serial)
            {
                if (vitalsBridgeUDP != null) { vitalsBridgeUDP.Close(); }
                try
                {
                    if (comPort == null || !comPort.IsOpen)
                    {
                        if (comPort == null)
                        {
                            comPort = new SerialPort(comPortStr, comPortBaudRate);
                        }
                        comPort.PortName = comPortStr;
                        comPort.BaudRate = comPortBaudRate;
                        comPort.ReadBufferSize = 1500;
                        comPort.WriteBufferSize = 1500;
                        // The 50 ms timeouts make ReadLine and WriteLine give up quickly; Send and
                        // Receive catch the resulting exceptions.
                        comPort.ReadTimeout = 50;
                        comPort.WriteTimeout = 50;
                        comPort.Open();
                        connInfo = new VitalsBridgeConnectionInfo(comPortStr, vbNameStr, vbCommType);
                    }
                    // This also runs when the port was already open, so a previous UDP link is
                    // dropped in either case.
                    ip = IPAddress.None;
                    vitalsBridgeUDP = null;
                }
                catch (Exception e)
                {
                    Console.WriteLine("Unable to open a serial port for VitalsBridge " + vbNameStr + " on  " + comPortStr + ": " + e.Message);
                    // With commSource Unknown, Send and Receive do nothing. comPort may still hold
                    // the unopened port object, and the next serial Initialize reuses it after
                    // setting its name and baud rate.
                    connInfo = new VitalsBridgeConnectionInfo("unknown", vbNameStr, VitalsBridgeCommType.Unknown);
                }
            }

            else if (vbCommType.Equals(VitalsBridgeCommType.Eth) || vbCommType.Equals(VitalsBridgeCommType.Wifi))
            {
                // An unparsable address marks the link Unknown and leaves any existing UDP client
                // or serial port as it is.
                if (IPAddress.TryParse(ipAddrStr, out ip))
                {
                    IPEndPoint vbIPEndPoint = new IPEndPoint(ip, udpPort);
                    vitalsBridgeUDP = new AsyncUDPClient(false);
                    vitalsBridgeUDP.Connect(vbIPEndPoint);
                    connInfo = new VitalsBridgeConnectionInfo(ip, vbNameStr, vbCommType);
                    // The serial port is closed only after the UDP client has been created and
                    // connected.
                    if (comPort != null) { comPort.Close(); }
                    comPort = null;
                }
                else
                {
                    connInfo = new VitalsBridgeConnectionInfo(IPAddress.None, vbNameStr, VitalsBridgeCommType.Unknown);
                }
            }
            else
            {
                // Any other comm type gives Unknown and leaves any existing transport in place.
                connInfo = new VitalsBridgeConnectionInfo(IPAddress.None, vbNameStr, VitalsBridgeCommType.Unknown);
            }
        }

        public void Close()
        {
            if (vitalsBridgeUDP != null) { vitalsBridgeUDP.Close(); }
            if (comPort != null) { comPort.Close(); }
            // The server name is kept so that ToString still reports it; the fields are not
            // nulled, but Unknown turns Send and Receive into no-ops.
            connInfo = new VitalsBridgeConnectionInfo(IPAddress.None, connInfo.serverName, VitalsBridgeCommType.Unknown);
        }

        /// <summary>
        /// Only the UDP client is closed before re-initializing. An open serial port is kept while
        /// the link stays serial, and Initialize reuses it as it is.
        /// </summary>
        public void Reset(string comPortStr, int comPortBaudRate, string ipAddrStr, int udpPort, string vbNameStr, VitalsBridgeCommType vbCommType)
        {
            if (vbCommType.Equals(VitalsBridgeCommType.Eth) || vbCommType.Equals(VitalsBridgeCommType.Wifi))
            {
                if (vitalsBridgeUDP != null) { vitalsBridgeUDP.Close(); }
            }
            Initialize(comPortStr, comPortBaudRate, ipAddrStr, udpPort, vbNameStr, vbCommType);
            // One Receive runs right after re-initializing. On serial this waits up to the 50 ms
            // read timeout for a line and stores it in dataRecvd.
            Receive();
        }

        /// <summary>
        /// dataSent is cleared first. Serial uses WriteLine, which appends the port's newline. For
        /// UDP the sent flag is read later from the client through dataHasBeenSent, and an Unknown
        /// link sends nothing.
        /// </summary>
        public void Send(string data)
        {
            dataSent = false;
            if (connInfo.commSource.Equals(VitalsBridgeCommType.Serial))
            {
                try
                {
                    comPort.WriteLine(data);
                    dataSent = true;
                }
                catch
                {
                    Console.WriteLine("Unable to send " + data.Length + " bytes over " + connInfo.serialPort);
                    dataSent = false;
                }
            }
            else if (connInfo.commSource.Equals(VitalsBridgeCommType.Eth) || connInfo.commSource.Equals(VitalsBridgeCommType.Wifi))
            {
                vitalsBridgeUDP.Send(data);
            }
            else
            {
                dataSent = false;
            }
        }

        /// <summary>
        /// On serial a timeout or any read error leaves dataRecvd empty, so dataHasBeenReceived is
        /// false. On UDP this only starts the client's receive, and the reply is read later through
        /// dataReceived.
        /// </summary>
        public void Receive()
        {
            dataRecvd = "";
            if (connInfo.commSource.Equals(VitalsBridgeCommType.Serial))
            {
                try
                {
                    dataRecvd = comPort.ReadLine();
                }
                catch
                {
                    dataRecvd = "";
                }
            }
            else if (connInfo.commSource.Equals(VitalsBridgeCommType.Eth) || connInfo.commSource.Equals(VitalsBridgeCommType.Wifi))
            {
                vitalsBridgeUDP.Receive();
            }
        }

        /// <summary>
        /// Sends "[STATUS]@" up to two times. After each send that succeeds, it receives once and
        /// returns true if the reply starts with "[assoc]". Example: a serial reply beginning
        /// "[assoc]" to the first send returns true after one exchange; two timeouts return false.
        /// An Unknown link returns false without sending.
        /// </summary>
        private bool checkAssoc()
        {
            if (!connInfo.commSource.Equals(VitalsBridgeCommType.Unknown))
            {
                for (int i = 0; i < 2; i++)
                {
                    Send("[STATUS]@");
                    if (this.dataHasBeenSent)
                    {
                        this.Receive();
                        if (this.dataHasBeenReceived)
                        {
                            if (this.dataReceived.StartsWith("[assoc]"))
                            {
                                return true;
                            }
                        }
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Each read runs the full status exchange, so it costs I/O time and overwrites the last
        /// received data.
        /// </summary>
        public bool isAssociated
        {
            get
            {
                return checkAssoc();
            }
        }

        public bool dataHasBeenReceived
        {
            get
            {
                if (connInfo.commSource.Equals(VitalsBridgeCommType.Eth) || connInfo.commSource.Equals(VitalsBridgeCommType.Wifi))
                {
                    return vitalsBridgeUDP.dataHasBeenReceived;
                }
                else
                {
                    return dataRecvd.Length > 0;
                }
            }
        }

        /// <summary>
        /// For UDP the getter also copies the client's flag into dataSent.
        /// </summary>
        public bool dataHasBeenSent
        {
            get
            {
                if (connInfo.commSource.Equals(VitalsBridgeCommType.Eth) || connInfo.commSource.Equals(VitalsBridgeCommType.Wifi))
                {
                    dataSent = vitalsBridgeUDP.dataHasBeenSent;
                }
                return dataSent;
            }
        }

        /// <summary>
        /// For UDP the getter copies the client's data into dataRecvd, so it holds whatever the
        /// client has at that moment.
        /// </summary>
        public string dataReceived
        {
            get
            {
                if (connInfo.commSource.Equals(VitalsBridgeCommType.Eth) || connInfo.commSource.Equals(VitalsBridgeCommType.Wifi))
                {
                    dataRecvd = vitalsBridgeUDP.dataReceived;
                }
                return dataRecvd;
            }
        }

        public bool isConnected
        {
            get
            {
                if (connInfo.commSource.Equals(VitalsBridgeCommType.Eth) || connInfo.commSource.Equals(VitalsBridgeCommType.Wifi))
                {
                    return vitalsBridgeUDP.isConnected;
                }
                else
                {
                    // An Unknown link short-circuits to false here without touching comPort.
                    return (connInfo.commSource.Equals(VitalsBridgeCommType.Serial) && comPort.IsOpen);
                }
            }
        }

        public VitalsBridgeConnectionInfo connectionInfo
        {
            get
            {
                return connInfo;
            }
        }
    }

    /// <summary>
    /// Never changed after construction. The IP constructor sets the port to "none", and the port
    /// constructor sets the address to IPAddress.None.
    /// </summary>
    public class VitalsBridgeConnectionInfo
    {
        IPAddress ipAddr;
        string name;
        VitalsBridgeCommType source;
        string comPort;

        public VitalsBridgeConnectionInfo(IPAddress ipAddr, string name, VitalsBridgeCommType source)
        {
            this.ipAddr = ipAddr;
            this.name = name;
            this.source = source;
            this.comPort = "none";
        }
        public VitalsBridgeConnectionInfo(string comPort, string name, VitalsBridgeCommType source)
        {
            this.comPort = comPort;
            this.name = name;
            this.source = source;
            this.ipAddr = IPAddress.None;
        }

        public string serverName
        {
            get { return name; }
        }

        public VitalsBridgeCommType commSource
        {
            get { return source; }
        }

        public IPAddress ipAddress
        {
            get { return ipAddr; }
        }

        public string serialPort
        {
            get { return comPort; }
        }

        /// <summary>
        /// An Eth record gives "Eth:" plus the name, a colon and the address text. A Serial record
        /// ends with the port name instead. Unknown drops the type prefix and gives the name, a
        /// colon and the address.
        /// </summary>
        public override string ToString()
        {
            if (source == VitalsBridgeCommType.Eth || source == VitalsBridgeCommType.Wifi)
            {
                return source.ToString() + ":" + name + ":" + ipAddr.ToString();
            }
            else if (source == VitalsBridgeCommType.Serial)
            {
                return source.ToString() + ":" + name + ":" + comPort;
            }
            else
            {
                return name + ":" + ipAddr.ToString();
            }
        }
    }

    /// <summary>
    /// This object contains information pertaining to a discovered vitalsBridge
    /// </summary>
    public class VitalsBridgeIDResponse
    {
        private string name_;
        private string serialPort = "";
        private VitalsBridgeCommType source_;
        private IPAddress ipAddr;

        /// <summary>
        /// The serial form leaves ipAddress null, and the IP form leaves comPortName at its initial
        /// empty value.
        /// </summary>
        public VitalsBridgeIDResponse(VitalsBridgeCommType source, string name, string comPortName)
        {
            name_ = name;
            source_ = source;
            serialPort = comPortName;
        }

        public VitalsBridgeIDResponse(VitalsBridgeCommType source, string name, IPAddress ipAddress)
        {
            name_ = name;
            source_ = source;
            ipAddr = ipAddress;
        }

        /// <summary>
        /// Gets the name of the VitalsBridge
        /// </summary>
        public string name
        {
            get { return name_; }
        }

        /// <summary>
        /// Gets the comm source the VitalsBridge was found over (Eth, Serial, Wifi, etc...)
        /// </summary>
        public VitalsBridgeCommType source
        {
            get { return source_; }
        }

        /// <summary>
        /// Gets the serial port for the VitalsBridge (if the VitalsBridge was found over a serial connection)
        /// </summary>
        public string comPortName
        {
            get { return serialPort; }
            set { serialPort = value; }
        }

        /// <summary>
        /// Gets the IPAddress for the VitalsBridge (if the VitalsBridge was found over an Ethernet or Wifi connection)
        /// </summary>
        public IPAddress ipAddress
        {
            get { return ipAddr; }
            set { ipAddr = value; }
        }
    }
}
