using System.Net;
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
    /// <summary>Searches through the controller, as the dialog does, until the list holds a server.</summary>
    private static string search(VBConnectionController controller, out int events)
    {
        int raised = 0;
        controller.connection.serverListUpdatedEvent += (s, e) => Interlocked.Increment(ref raised);
        controller.searchForServers(true);
        for (int i = 0; i < 40 && controller.connection.getServerNameList().Count == 0; i++)
            Thread.Sleep(100);
        controller.searchForServers(false);
        events = raised;
        var list = controller.connection.getServerNameList();
        return list.Count > 0 ? list[0] : null;
    }

    [Fact]
    public void SearchListsTheDeviceAndConnectAssociates()
    {
        using (new DeviceStandIn())
        {
            var controller = new VBConnectionController();
            int events;
            string server = search(controller, out events);
            Assert.Equal("Eth:VB1:127.0.0.2", server);
            Assert.True(events > 0);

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
            for (int i = 0; i < 25 && !comm.dataHasBeenReceived; i++) { }
            Assert.Equal("[ver]2.2.17@", comm.dataReceived);
            comm.Close();
            for (int i = 0; i < 50 && !device.Received.Contains("[VER]"); i++) Thread.Sleep(20);
            Assert.Contains("[VER]", device.Received);
        }
    }

    [Theory]
    [InlineData("VB1")]                    // wrong number of parts
    [InlineData("Eth:VB1:127.0.0")]        // bad address
    [InlineData("Eth:VB9:127.0.0.9")]      // no device answers there
    public void AFailedConnectThrowsAndLeavesItNotConnected(string server)
    {
        var connection = new SimMan3GVitalsBridge.VitalsBridgeConnection(false);
        Assert.Throws<ConnectionException>(() => connection.connect(server));
        Assert.False(connection.connected);
    }
}
