/*
 * Runs the bridge from end to end against a DeviceStandIn process, with manikin values read from
 * the manikin.txt that Bench.Prepare writes, and checks both the messages the device receives and
 * the lines the controller logs. BridgingTests builds the whole chain in each test: a connected
 * manikin, a VitalsBridgeController and a SimMan3GController that polls. StartedDeviceTests
 * instead gets one started controller per test from its constructor and tears it down in Dispose.
 * The order of setup matters: Prepare sets the settings and the working folder before any device
 * process or controller is made. Time is moved forward by assigning timeIncrementMsec.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using SimMan3GVitalsBridge;
using SimMan3GVitalsBridge.Common;
using Xunit;

public class BridgingTests
{
    [Fact]
    public void ManikinVitalsAndWavesReachTheDeviceAsCommands()
    {
        Bench.Prepare();
        using (var device = new DeviceStandIn())
        {
            ManikinConnectionController manikin = Bench.ConnectManikin();
            // Keep holds the controller to the end of the run, so its finalizer cannot disable the
            // device in the middle of the test.
            VitalsBridgeController controller = Bench.Keep(VitalsBridgeController.Instantiate());
            SimMan3GController simMan3G = Bench.Keep(SimMan3GController.Instantiate(controller, manikin.connection));
            try
            {
                // SpO2 98 through the default curve (ratio = 400 - 3.6 SpO2) is 47; T1 is corrected by
                // the default temperature curve, set equal to measured.
                string[] expected = { "[ENABLE]", "[HR]72", "[RR]14", "[SPO2]47", "[SBP]120", "[DBP]80", "[MBP]93",
                    "[T1]36.5", "[T2]37", "[PAP_DIA]10", "[ECG]", "[ABP]", "[PAP]", "[CVP]", "[CO2]" };
                // The values go out with the first resends, a few seconds of polling in.
                Assert.True(Bench.WaitFor(() => expected.All(device.Received.Contains), 30000), device.Received);
                Assert.Equal(DeviceState.Started, controller.getDeviceState(DeviceType.VitalsBridge));

                // The value is appended to manikin.txt as a new heartRate line, and the test
                // expects the next polls to pick it up.
                Bench.SetManikinValue("heartRate", "88");
                Assert.True(Bench.WaitFor(() => device.Received.Contains("[HR]88")));
                Assert.Contains(controller.getAllNewLogData(DeviceType.VitalsBridge), line => line.Contains("VitalsBridge communication started"));
            }
            finally
            {
                // The finally block runs even when an assert fails, so polling and the device are
                // always stopped before the next test binds the same UDP port.
                simMan3G.stopRequestingSimMan3GData();
                controller.StopDevices();
            }
        }
    }

    [Fact]
    public void BaggingSetsTheRateAgainAfterAPause()
    {
        // The extra line starts the manikin at a rate of 5, which the regex below cannot match, so
        // a match there can only come from bagging.
        Bench.Prepare("RespiratoryRate=5");
        using (var device = new DeviceStandIn())
        {
            ManikinConnectionController manikin = Bench.ConnectManikin();
            VitalsBridgeController controller = Bench.Keep(VitalsBridgeController.Instantiate());
            SimMan3GController simMan3G = Bench.Keep(SimMan3GController.Instantiate(controller, manikin.connection));
            try
            {
                Assert.True(Bench.WaitFor(() => device.Received.Contains("[RR]5"), 30000), device.Received);
                Bench.SetManikinValue("Pause Simulation", "1");
                // Waiting until the poll sees the pause makes sure the pause really happened
                // before it is lifted; the 500 ms sleep then keeps it in place for a while.
                Assert.True(Bench.WaitFor(() => simMan3G.manikinPaused));
                System.Threading.Thread.Sleep(500);
                Bench.SetManikinValue("Pause Simulation", "0");
                Bench.SetManikinValue("artificialVentilations", "1");
                // One bagged breath of about two seconds: inspiration, expiration, inspiration; about 30 a minute.
                foreach (string direction in new[] { "1", "2", "1" })
                {
                    // Each state is held for one second, so the time from the first inspiration to
                    // the next is about two seconds.
                    Bench.SetManikinValue("bagMaskVentilationDirection", direction);
                    System.Threading.Thread.Sleep(1000);
                }
                // The pattern accepts two-digit rates from 20 to 59; for 200 there is no word
                // boundary after "20", so three-digit rates fail.
                Assert.True(Bench.WaitFor(() => Regex.IsMatch(device.Received, @"\[RR\][2-5]\d\b")), device.Received);
            }
            finally
            {
                simMan3G.stopRequestingSimMan3GData();
                controller.StopDevices();
            }
        }
    }

    [Fact]
    public void CalibrationsThatFailToLoadLeaveTheVitalsGoingOut()
    {
        // The Default device in this file has no Calibration elements, so none of the curves can
        // load.
        File.WriteAllText(Path.Combine(Bench.Prepare(), "Devices.xml"), "<Devices>\n<Device ID=\"Default\">\n</Device>\n</Devices>");
        using (var device = new DeviceStandIn())
        {
            long elapsed;
            // The elapsed time is not needed here; only the started controller is used.
            VitalsBridgeController controller = Bench.StartedController(out elapsed);
            try
            {
                // The test expects three load failures to be logged, and the vitals below must
                // still reach the device.
                Assert.Equal(3, controller.getAllNewLogData(DeviceType.VitalsBridge).Count(l => l.Contains("Cannot configure")));
                Assert.True(Bench.WaitFor(() => device.Received.Contains("[HR]") && device.Received.Contains("[T1]")), device.Received);
            }
            finally
            {
                controller.StopDevices();
            }
        }
    }

    [Fact]
    public void AnIncompatibleManikinIsListedButRefused()
    {
        Bench.Prepare("Version=6.0");
        // These are the same listing steps as Bench.ConnectManikin, but the test stops before
        // connecting so it can check the name first.
        var manikin = new ManikinConnectionController();
        manikin.searchForServers(true);
        string name = manikin.connection.getServerNameList()[0];
        manikin.searchForServers(false);
        Assert.Contains("Incompatible", name);
        // Connecting is refused with a ConnectionException and leaves connected false.
        Assert.Throws<ConnectionException>(() => manikin.connect(name));
        Assert.False(manikin.connection.connected);
    }

    [Fact]
    public void LosingThePingsStopsTheDevice()
    {
        Bench.Prepare();
        VitalsBridgeController controller;
        long elapsed;
        using (new DeviceStandIn())
        {
            // Disposing the DeviceStandIn kills the process once the device has started, so no
            // more pings arrive.
            controller = Bench.StartedController(out elapsed);
        }
        // The pings are checked every five seconds of the controller's clock; the fourth check
        // without one stops the device.
        controller.timeIncrementMsec = 5000 - elapsed % 5000;
        // For example, if elapsed is 1840, the first step is 3160 ms and brings the clock to the
        // first check at 5000; the three loop steps then reach the checks at 10000, 15000 and
        // 20000, the fourth without a ping.
        for (int i = 0; i < 3; i++)
        {
            controller.timeIncrementMsec = 5000;
        }
        Assert.Equal(DeviceState.Stopped, controller.getDeviceState(DeviceType.VitalsBridge));
        Assert.Contains(controller.getAllNewLogData(DeviceType.VitalsBridge), line => line.Contains("Lost communication with VitalsBridge"));
    }
}

/// <summary>The rules the bridging rests on, against one started device.</summary>
public class StartedDeviceTests : IDisposable
{
    /// <summary>
    /// xUnit makes a new instance for every test, so each test gets a fresh Prepare, device process
    /// and started controller.
    /// </summary>
    private readonly DeviceStandIn device;
    private readonly VitalsBridgeController controller;

    public StartedDeviceTests()
    {
        Bench.Prepare();
        device = new DeviceStandIn();
        long elapsed;
        try
        {
            controller = Bench.StartedController(out elapsed);
        }
        catch
        {
            // Dispose is never called when a constructor throws, so the device process has to be
            // killed here before the exception is rethrown.
            device.Dispose();
            throw;
        }
    }

    public void Dispose()
    {
        controller.StopDevices();
        device.Dispose();
    }

    /// <summary>
    /// One 80 ms step, the same as one polling tick, is what sends the queued commands out.
    /// </summary>
    private void flush()
    {
        controller.timeIncrementMsec = 80;
    }

    /// <summary>The values of the last message with this prefix the device received.</summary>
    private string[] lastReceived(string prefix)
    {
        Assert.True(Bench.WaitFor(() => device.Received.Contains(prefix)), prefix + " not received");
        // Received ends each line with AppendLine, so splitting on '\n' can leave a trailing '\r';
        // Trim removes it. For example, "[ECG]201,201\r" gives {"201","201"}.
        string line = device.Received.Split('\n').Last(l => l.StartsWith(prefix));
        return line.Substring(prefix.Length).Trim().Split(',');
    }

    private static List<KeyValuePair<int, int>> samples(int fromMs, int toMs, int stepMs, int value)
    {
        var list = new List<KeyValuePair<int, int>>();
        // Both ends are included: samples(0, 100, 1, v) gives 101 pairs, and samples(0, 0, 1, v)
        // gives the single marker pair at 0 ms.
        for (int t = fromMs; t <= toMs; t += stepMs) list.Add(new KeyValuePair<int, int>(t, value));
        return list;
    }

    [Fact]
    public void WavesAreResampledAndCappedAtFortySamples()
    {
        // A first list only marks where the wave starts; the next is resampled from there:
        // 1 ms samples over 100 ms give one ECG sample every 10 ms, scaled by 0.1107 x - 795.
        controller.updateECGWaveSamples(samples(0, 0, 1, 9000));
        // For example, 0.1107 × 9000 − 795 is 201.3, so each of the ten samples goes out as 201.
        controller.updateECGWaveSamples(samples(0, 100, 1, 9000));
        flush();
        Assert.Equal(Enumerable.Repeat("201", 10), lastReceived("[ECG]"));

        // Two seconds of CVP, one sample every 40 ms, are cut to the newest 40.
        controller.updateIBPWaveSamples(samples(0, 0, 10, 400000), InvasivePressureType.CVP, 0, false);
        // 201 samples over 2000 ms give 50 at one every 40 ms; only the newest 40 remain.
        controller.updateIBPWaveSamples(samples(0, 2000, 10, 400000), InvasivePressureType.CVP, 0, false);
        flush();
        Assert.Equal(40, lastReceived("[CVP]").Length);

        // A list of only new samples is read from its first one: 200 ms of CO2 give one every 40 ms.
        controller.updateCO2WaveSamples(samples(0, 0, 10, 100000));
        // The samples run from 10 to 200 ms, twenty in all, and resampling them at 40 ms gives
        // five.
        controller.updateCO2WaveSamples(samples(10, 200, 10, 100000));
        flush();
        Assert.Equal(5, lastReceived("[CO2]").Length);

        // Lists shorter than the 20 ms period add up to it: a PAP sample goes out every fourth 5 ms list.
        controller.updateIBPWaveSamples(samples(0, 0, 5, 80000), InvasivePressureType.PAP, 0, false);
        // Each call passes a single sample at t ms, following the marker at 0.
        for (int t = 5; t <= 40; t += 5)
            controller.updateIBPWaveSamples(samples(t, t, 5, 80000), InvasivePressureType.PAP, 0, false);
        flush();
        Assert.Single(lastReceived("[PAP]"));
    }

    [Fact]
    public void OutOfRangeVitalsAreLoggedAndNotSent()
    {
        controller.updateHeartRate(10);
        controller.updateRespRate(150);
        // With the override cleared, updateSpO2 takes 120 as a SpO2 setting, and the test expects
        // it to be logged as invalid.
        controller.spO2RatioOverride = false;
        controller.updateSpO2(120);
        flush();
        List<string> log = controller.getAllNewLogData(DeviceType.VitalsBridge);
        Assert.Contains(log, l => l.Contains("heart rate setting = 10 is invalid"));
        Assert.Contains(log, l => l.Contains("respiratory rate setting = 150 is invalid"));
        Assert.Contains(log, l => l.Contains("SpO2 setting = 120 is invalid"));
        // Only the heart rate and the respiratory rate are checked as absent from the device's
        // messages.
        Assert.DoesNotContain("[HR]10", device.Received);
        Assert.DoesNotContain("[RR]150", device.Received);
    }

    [Fact]
    public void OnlyTheNewestTwentyQueuedCommandsAreSent()
    {
        // HR 30 to 54 makes 25 commands queued before one flush. Keeping the newest 20 sends 35 to
        // 54 and drops 30 to 34, the five "too many cmds" log lines.
        for (int hr = 30; hr < 55; hr++)
        {
            controller.updateHeartRate(hr);
        }
        flush();
        Assert.True(Bench.WaitFor(() => device.Received.Contains("[HR]54")));
        Assert.DoesNotContain("[HR]34", device.Received);
        Assert.Contains("[HR]35", device.Received);
        Assert.Equal(5, controller.getAllNewLogData(DeviceType.VitalsBridge).Count(l => l.Contains("too many cmds")));
    }

    [Fact]
    public void BatteryAndFirmwareRepliesAreUsed()
    {
        // [get_batt]900,1: 900 counts are 14.08 V, 45% between 12.75 V and 15.7 V; 1 is not external power.
        Assert.Equal(0.451, controller.battLvl, 3);
        Assert.False(controller.onPwr);

        // A reply split over two reads is joined (the device's pings may come between, so it is tried a few times).
        using (var sender = new UdpClient())
        {
            // Trying stops early once the joined 950 reading has raised battLvl above 0.8.
            for (int tries = 0; tries < 5 && controller.battLvl < 0.8; tries++)
            {
                foreach (string part in new[] { "[get_batt]95", "0,1@" })
                {
                    // Port 14996 is the one the controller binds. Each part is followed by a pause
                    // and a flush so that it arrives as its own read, and joined they make
                    // "[get_batt]950,1@".
                    sender.Send(Encoding.ASCII.GetBytes(part), part.Length, "127.0.0.1", 14996);
                    System.Threading.Thread.Sleep(20);
                    flush();
                }
            }
        }
        // 950 counts are 15.27 V, 85%.
        Assert.Equal(0.853, controller.battLvl, 3);
        // Firmware 2.2.17 takes ECG and zeroes pressures by command rather than by flat samples.
        Assert.Equal(ECGCompatiblityState.Compatible, controller.ecgCompatibility);
        // Because this firmware zeroes by command, asking to zero ABP sends [ABP_ZERO] with the
        // value 1.
        controller.sendIBPWaveZero(true, InvasivePressureType.ABP);
        flush();
        Assert.Equal(new[] { "1" }, lastReceived("[ABP_ZERO]"));
    }

    [Fact]
    public void ClosingTheSpO2ScreenBeforeTheLastPointRestoresScaleAndSpO2()
    {
        controller.spO2RatioOverride = false;
        controller.updateSpO2(98);
        // The pleth form is made while the scale is still the default, so originalScaleFactor
        // keeps 4 even after the scale is set to 7.
        var pleth = new PlethScaleForm(controller, "Early");
        controller.spo2ScaleFactor = 7;
        var form = new SpO2CalForm(controller, "Early", pleth.originalScaleFactor, controller.spO2);
        form.Show();
        form.CalibrateSpO2();
        form.submitBtn.PerformClick();
        // Only what arrives after this mark is checked, so messages sent before the form closed
        // cannot satisfy the asserts.
        int mark = device.Received.Length;
        form.Close();
        flush();

        Assert.Equal(4, controller.spo2ScaleFactor);
        Assert.False(controller.spO2RatioOverride);
        Assert.Equal(98, controller.spO2);
        // The default curve gives 400 − 3.6 × 98 = 47.2, sent as 47.
        Assert.True(Bench.WaitFor(() => device.Received.Substring(mark).Contains("[SPO2]47")));
        Assert.Contains("[SPO2_SCALE]4", device.Received.Substring(mark));
    }
}

public class CalibrationRefusalTests
{
    [Fact]
    public void CalibratingWhileTheDeviceIsNotStartedIsRefused()
    {
        Bench.Prepare();
        // No VitalsBridge answers, so the device never starts.
        VitalsBridgeController controller = Bench.Keep(VitalsBridgeController.Instantiate());
        using (var screens = new ScreenDriver())
        {
            var form = new TemperatureCalForm(controller, "Refused", 37, 37);
            Assert.True(form.IsDisposed);
            Assert.Equal(new[] { "Calibration Error" }, screens.MessageBoxes);
        }
    }
}
