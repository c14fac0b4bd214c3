/*
 * Exercises the VitalsBridge connection layer against a DeviceStandIn on UDP port 14996. One test
 * covers server search, one connecting through the controller, one the login dialog, and one the
 * raw VitalsBridgeComm link. search drives a controller's discovery the way the dialog does and
 * reports how many list updates it raised. heldPorts counts this process's port-14996 UDP sockets
 * and tty descriptors, so tests can show that Reset, Close and failed connects leave none behind.
 */
using System;
using System.IO;
using System.Net;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
using SimMan3GVitalsBridge.Common;
using VitalsBridgeNetworkConfig;
using VitalsBridgeNetworkConfig.Properties;
using Xunit;

// Every test here binds UDP port 14996: they must not run side by side.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class VitalsBridgeConnectionTests
{
    /// <summary>Searches through the controller, as the dialog does, until the list holds a server and done, if given, holds.</summary>
    private static string search(VBConnectionController controller, out int events, Func<bool> done = null)
    {
        int raised = 0;
        // Counted with Interlocked because the handler may run on a thread other than the test's.
        controller.connection.serverListUpdatedEvent += (s, e) => Interlocked.Increment(ref raised);
        controller.searchForServers(true);
        // Polls at most 40 times at 100 ms, about four seconds, until a server is listed and done,
        // if given, returns true.
        for (int i = 0; i < 40 && (controller.connection.getServerNameList().Count == 0 || (done != null && !done())); i++)
            Thread.Sleep(100);
        // The search is stopped before the list is read, so the list cannot change while it is
        // returned.
        controller.searchForServers(false);
        events = raised;
        var list = controller.connection.getServerNameList();
        return list.Count > 0 ? list[0] : null;
    }

    [Fact]
    public void SearchListsTheDeviceAndConnectAssociates()
    {
        using (var device = new DeviceStandIn())
        {
            var controller = new VBConnectionController();
            int events;
            // Six search rounds: each round's reply is read on its own, so nearly every round tells of the list.
            string server = search(controller, out events, () => Regex.Matches(device.Received, "v2.2").Count >= 6);
            // A listed name has the form source:name:address, which connect parses into the
            // serverInfo fields checked below.
            Assert.Equal("Eth:VB1:127.0.0.2", server);
            Assert.True(events >= 4, events + " list updates");

            controller.connect(server);
            Assert.True(controller.connection.connected);
            VitalsBridgeConnectionInfo info = controller.connection.serverInfo;
            Assert.Equal("VB1", info.serverName);
            Assert.Equal(IPAddress.Parse("127.0.0.2"), info.ipAddress);
            Assert.Equal(VitalsBridgeCommType.Eth, info.commSource);
        }
    }

    [Fact]
    public void TheDialogListsTheDeviceAndConnectSavesTheChoice()
    {
        // Reset clears values from earlier runs, so the saved name, address and source must come
        // from this connect.
        Settings.Default.Reset();
        using (new DeviceStandIn())
        {
            var controller = new VBConnectionController();
            Assert.Equal(DialogResult.OK, LoginDriver.ConnectWhenListed(new LoginForm(controller)));
            Assert.True(controller.connection.connected);
            Assert.Equal("VB1", Settings.Default.VBConnInfoName);
            Assert.Equal("127.0.0.2", Settings.Default.VBConnInfoIP);
            Assert.Equal((uint)VitalsBridgeCommType.Eth, Settings.Default.VBConnInfoSource);
            controller.disconnect(ConnectionType.VitalsBridge);
        }
    }

    [Fact]
    public void EthernetOnlyLeavesOutAWifiDevice()
    {
        using (new DeviceStandIn("VBW 127.0.0.2 2.2.17 w"))
        {
            var controller = new VBConnectionController();
            int events;
            Assert.Equal("Wifi:VBW:127.0.0.2", search(controller, out events));

            controller = new VBConnectionController();
            controller.ethernetConnectionOnly = true;
            // With ethernetConnectionOnly set, the Wifi device is never listed, so search waits
            // its full four seconds and returns null.
            Assert.Null(search(controller, out events));
        }
    }

    [Fact]
    public void CommSendsAndReceivesAndIsAssociated()
    {
        using (var device = new DeviceStandIn())
        {
            var comm = new VitalsBridgeComm("none", 57600, "127.0.0.2", 14996, "VB1", VitalsBridgeCommType.Eth);
            Assert.True(comm.isAssociated);

            comm.Send("[VER]@");
            Assert.True(comm.dataHasBeenSent);
            comm.Receive();
            // Spins up to 25 times waiting for the reply flag.
            for (int i = 0; i < 25 && !comm.dataHasBeenReceived; i++) { }
            Assert.Equal("[ver]2.2.17@", comm.dataReceived);
            comm.Close();
            // Polls up to 50 times at 20 ms for the [VER] sent earlier to show in the device's
            // record.
            for (int i = 0; i < 50 && !device.Received.Contains("[VER]"); i++) Thread.Sleep(20);
            Assert.Contains("[VER]", device.Received);
        }

        // With no usable link nothing is sent or read.
        var none = new VitalsBridgeComm("none", 57600, "", 14996, "VB1", VitalsBridgeCommType.Unknown);
        // Unknown type and an empty address give no association, and Send, Receive and Close still
        // return without throwing.
        none.Send("[VER]@");
        none.Receive();
        Assert.False(none.isAssociated);
        none.Close();
    }

    /// <summary>This process's UDP sockets bound to port 14996 and its open serial ports.</summary>
    private static int heldPorts()
    {
        // Counts /proc/net/udp entries whose local port is 3A94, which is 14996 in hexadecimal;
        // this only works on Linux.
        int sockets = Regex.Matches(File.ReadAllText("/proc/net/udp"), @"^ *\d+: [0-9A-F]{8}:3A94 ", RegexOptions.Multiline).Count;
        var ls = System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo("ls", "-l /proc/" + System.Diagnostics.Process.GetCurrentProcess().Id + "/fd") { UseShellExecute = false, RedirectStandardOutput = true });
        // Each open serial port shows up in ls -l of the process's fd folder as a link to a
        // /dev/tty path.
        return sockets + Regex.Matches(ls.StandardOutput.ReadToEnd(), "-> /dev/tty").Count;
    }

    [Fact]
    public void CommResetOpensTheNamedLinkAndReleasesTheOldOne()
    {
        // Taken before any link is opened, so the count after Close must return to this baseline.
        int held = heldPorts();
        using (new DeviceStandIn())
        {
            var comm = new VitalsBridgeComm("none", 57600, "127.0.0.2", 14996, "VB1", VitalsBridgeCommType.Eth);
            Assert.True(comm.isAssociated);
            // A serial port that does not exist fails to open and leaves the source as Unknown.
            comm.Reset("/dev/ttyNone", 57600, "", 14996, "VB1", VitalsBridgeCommType.Serial);
            Assert.Equal(VitalsBridgeCommType.Unknown, comm.connectionInfo.commSource);
            // The machine's serial port, where it has one, is opened after a failed one.
            comm.Reset("/dev/ttyS0", 57600, "", 14996, "VB1", VitalsBridgeCommType.Serial);
            // Whether the serial Reset succeeds depends on the machine having /dev/ttyS0.
            Assert.Equal(File.Exists("/dev/ttyS0") ? VitalsBridgeCommType.Serial : VitalsBridgeCommType.Unknown, comm.connectionInfo.commSource);
            comm.Reset("none", 57600, "127.0.0.2", 14996, "VB1", VitalsBridgeCommType.Eth);
            Assert.True(comm.isAssociated);
            comm.Close();
        }
        // Equal counts show that each Reset released the link it replaced and Close released the
        // last.
        Assert.Equal(held, heldPorts());
    }

    [Theory]
    [InlineData("VB1")]                    // wrong number of parts
    [InlineData("Eth:VB1:127.0.0")]        // bad address
    [InlineData("Eth:VB9:127.0.0.9")]      // no device answers there
    [InlineData("Serial:VB9:/dev/ttyS0")]  // no device answers on the machine's serial port (if it has one)
    public void AFailedConnectThrowsAndLeavesItNotConnected(string server)
    {
        var connection = new SimMan3GVitalsBridge.VitalsBridgeConnection(false);
        int held = heldPorts();
        // All four inputs must end in ConnectionException, never in another exception type.
        Assert.Throws<ConnectionException>(() => connection.connect(server));
        Assert.False(connection.connected);
        // A failed connect must also leave no socket or serial port open.
        Assert.Equal(held, heldPorts());
    }
}
