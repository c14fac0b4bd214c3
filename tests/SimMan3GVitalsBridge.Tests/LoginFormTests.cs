/*
 * Drives the login dialog while a DeviceStandIn answers. Once both lists are filled it connects,
 * and the test checks that the local manikin and the Eth bridge entry are selected and both
 * controllers are connected.
 */
using System.Linq;
using System.Windows.Forms;
using SimMan3GVitalsBridge;
using SimMan3GVitalsBridge.Common;
using Xunit;

public class LoginFormTests
{
    [Fact]
    public void TheDialogListsTheManikinAndTheDeviceAndConnectJoinsBoth()
    {
        Bench.Prepare();
        using (new DeviceStandIn())
        {
            var manikins = new ManikinConnectionController();
            var bridges = new VBConnectionController();
            // The controllers are passed by ref, so if the form replaces either one, these
            // variables see the replacement. lists[0] holds manikins and lists[1] bridges, as the
            // asserts below show.
            var login = new LoginForm(ref manikins, ref bridges);
            ListBox[] lists = login.Controls.OfType<ListBox>().ToArray();

            Assert.Equal(DialogResult.OK, LoginDriver.ConnectWhenListed(login));
            Assert.Contains("(127.0.0.1)", (string)lists[0].SelectedItem);
            Assert.Equal("Eth:VB1:127.0.0.2", lists[1].SelectedItem);
            Assert.True(manikins.connection.connected);
            Assert.True(bridges.connection.connected);
            manikins.disconnect(ConnectionType.SimMan3GManikin);
            bridges.disconnect(ConnectionType.VitalsBridge);
        }
    }
}
