// Stand-in for the VitalsBridge device (not the device's firmware): a console program that answers
// the program's UDP messages on port 14996 the way the programs expect a VitalsBridge to, and
// prints every message it receives, one a line.
// Arguments: name (VB1), own address (127.0.0.2), firmware version (2.2.17), link e or w (e).
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace VitalsBridgeSim
{
    static class Program
    {
        const int Port = 14996;
        static string name, version, link;
        static UdpClient own;
        static IPEndPoint peer;
        static bool enabled;
        static readonly object sync = new object();

        static void Main(string[] args)
        {
            name = args.Length > 0 ? args[0] : "VB1";
            IPAddress address = IPAddress.Parse(args.Length > 1 ? args[1] : "127.0.0.2");
            version = args.Length > 2 ? args[2] : "2.2.17";
            link = args.Length > 3 ? args[3] : "e";

            own = Listen(address);
            var listeners = new List<UdpClient> { own };
            foreach (IPAddress addr in Dns.GetHostEntry(Dns.GetHostName()).AddressList)
            {
                if (addr.AddressFamily != AddressFamily.InterNetwork)
                    continue;
                byte[] bytes = addr.GetAddressBytes();
                bytes[3] = 255;
                IPAddress broadcast = new IPAddress(bytes);
                if (!broadcast.Equals(address))
                    listeners.Add(Listen(broadcast));
            }
            foreach (UdpClient listener in listeners)
            {
                UdpClient client = listener;
                new Thread(() => ReceiveLoop(client)) { IsBackground = true }.Start();
            }
            Console.WriteLine("VitalsBridge stand-in " + name + " at " + address + ", firmware " + version + ", link " + link);

            while (true)
            {
                Thread.Sleep(1000);
                lock (sync)
                {
                    if (enabled && peer != null)
                        Reply("[vb]2048,512,512,0@");
                }
            }
        }

        static UdpClient Listen(IPAddress address)
        {
            var client = new UdpClient();
            client.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
            client.Client.Bind(new IPEndPoint(address, Port));
            return client;
        }

        static void ReceiveLoop(UdpClient client)
        {
            while (true)
            {
                IPEndPoint from = null;
                string text = Encoding.ASCII.GetString(client.Receive(ref from));
                foreach (string message in text.Split(new[] { '@' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    Console.WriteLine(message);
                    lock (sync)
                    {
                        peer = new IPEndPoint(from.Address, Port);
                        Answer(message);
                    }
                }
            }
        }

        static void Answer(string message)
        {
            if (message.StartsWith("[ID]VitalsBridge v"))
                Reply("[id]VitalsBridge v2.2:" + link + ":" + name + "@");
            else if (message.StartsWith("[ASSOC]") || message.StartsWith("[STATUS]"))
                Reply("[assoc]@");
            else if (message.StartsWith("[ENABLE]"))
            {
                enabled = true;
                Reply("[enabled]@");
            }
            else if (message.StartsWith("[DISABLE]"))
            {
                enabled = false;
                Reply("[disabled]@");
            }
            else if (message.StartsWith("[GET_BATT]"))
                Reply("[get_batt]900,1@");
            else if (message.StartsWith("[VER]"))
                Reply("[ver]" + version + "@");
        }

        static void Reply(string message)
        {
            byte[] bytes = Encoding.ASCII.GetBytes(message);
            own.Send(bytes, bytes.Length, peer);
        }
    }
}
