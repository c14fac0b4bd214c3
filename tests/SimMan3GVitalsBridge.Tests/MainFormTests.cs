/*
 * Runs MainForm against a DeviceStandIn and a prepared bench, then checks what the device receives
 * and what the form shows. xUnit builds each test a fresh form and device through the constructor,
 * which waits until the status label reports Started. Dispose closes the form unless the test
 * already did, then releases the device. ScreenDriver answers modal screens opened by a button,
 * because its Windows Forms timer keeps ticking inside the dialog's message loop. Tests record
 * device.Received.Length before acting, so only messages sent afterwards count.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using SimMan3GVitalsBridge;
using SimMan3GVitalsBridge.Properties;
using Xunit;

/// <summary>
/// Answers the modal screens as a user would: accepts the pleth scale, puts the slider of each
/// calibration point where the user matched the monitor, submits it, and closes message boxes.
/// </summary>
sealed class ScreenDriver : IDisposable
{
    /// <summary>
    /// A Windows Forms timer, so ticks run on the UI thread and reach forms shown modally by a
    /// click on that same thread.
    /// </summary>
    private readonly Timer timer = new Timer { Interval = 100 };
    public readonly List<string> MessageBoxes = new List<string>();

    public ScreenDriver(Func<double, int> sliderForTarget = null)
    {
        timer.Tick += (s, e) =>
        {
            // The open forms are copied to a list first because closing a form changes
            // Application.OpenForms during the loop.
            foreach (Form form in Application.OpenForms.Cast<Form>().ToList())
            {
                if (form is PlethScaleForm pleth)
                    pleth.OnPlethScaleCompleted();
                else if (form is CalForm cal && cal.submitBtn.Enabled)
                {
                    cal.calTrackBar.Value = sliderForTarget(double.Parse(cal.tgtValLbl.Text, CultureInfo.InvariantCulture));
                    cal.submitBtn.PerformClick();
                }
                else if (form.GetType().Name == "MessageBoxForm")
                {
                    // The caption is recorded before closing, so a test can assert which message
                    // boxes, if any, appeared.
                    MessageBoxes.Add(form.Text);
                    form.Close();
                }
            }
        };
        timer.Start();
    }

    public void Dispose() { timer.Dispose(); }
}

public class MainFormTests : IDisposable
{
    private readonly string folder;
    private readonly DeviceStandIn device;
    private readonly MainForm form;

    public MainFormTests()
    {
        folder = Bench.Prepare();
        device = new DeviceStandIn();
        // The DeviceStandIn exists before the form is built, so the form's startup finds a device
        // answering.
        form = Bench.Keep(new MainForm(Bench.ConnectManikin().connection));
        form.Show();
        Assert.True(Bench.WaitFor(() => status.Contains("Started")), status);
    }

    public void Dispose()
    {
        // The first test closes the form itself, so Close is skipped once the form is disposed.
        if (!form.IsDisposed) form.Close();
        device.Dispose();
    }

    /// <summary>
    /// Searches only the form's direct child controls and throws if none match.
    /// </summary>
    private T control<T>(Func<T, bool> match) where T : Control { return form.Controls.OfType<T>().First(match); }
    private string labelText(string start) { return form.Controls.OfType<Label>().Select(l => l.Text).FirstOrDefault(t => t.StartsWith(start)) ?? ""; }
    private string status { get { return labelText("VitalsBridge"); } }
    /// <summary>
    /// The two combo boxes are told apart by whether their items include Temperature: the type list
    /// does, the names list does not.
    /// </summary>
    private ComboBox calType { get { return control<ComboBox>(c => c.Items.Contains("Temperature")); } }
    private ComboBox calNames { get { return control<ComboBox>(c => !c.Items.Contains("Temperature")); } }
    private void click(string text) { control<Button>(b => b.Text == text).PerformClick(); }

    /// <summary>
    /// The value of the newest message with this prefix the device received after from; a wave's
    /// samples ("[CO2]0.18,0.18") that were on their way are not a value.
    /// </summary>
    private double nextReceived(string prefix, int from)
    {
        string line = null;
        // Only text after from is searched. LastOrDefault takes the newest matching line, and
        // lines with a comma are wave samples, so they are skipped. The assignment inside the
        // lambda keeps the line for parsing; if none arrives, the assert fails with the prefix as
        // its message.
        Assert.True(Bench.WaitFor(() => (line = device.Received.Substring(from).Split('\n').LastOrDefault(l => l.StartsWith(prefix) && !l.Contains(","))) != null), prefix);
        return double.Parse(line.Substring(prefix.Length), CultureInfo.InvariantCulture);
    }

    [Fact]
    public void ShowsBothDevicesSwitchesWavesAndSavesSettingsOnClose()
    {
        TextBox log = control<TextBox>(t => t.Multiline);
        // The firmware version, and with it the ECG line, comes after the battery reply.
        Assert.True(Bench.WaitFor(() => log.Text.Contains("VitalsBridge communication started") && status.Contains("Battery: 45%")
            && status.Contains("ECG: Compatible")), status);
        Assert.Contains(": connected", labelText("SimMan 3G"));
        Assert.True(Bench.WaitFor(() => labelText("HR").StartsWith("HR 72   SpO2 98%")));

        // Messages the device received before this point are ignored by nextReceived.
        int mark = device.Received.Length;
        control<CheckBox>(c => c.Text == "CO2").Checked = false;
        control<NumericUpDown>(n => n.DecimalPlaces == 1).Value = 1.0m;
        Assert.Equal(0.0, nextReceived("[CO2]", mark));
        Assert.Equal(37.5, nextReceived("[T1]", mark));

        // A random value, so the check below cannot pass on a port saved by an earlier run.
        string chosen = Guid.NewGuid().ToString("N");
        Settings.Default.VBConnInfoComPort = chosen;
        form.Close();
        Assert.True(Bench.WaitFor(() => device.Received.Contains("[DISABLE]")));
        // A new Settings instance reads what was stored, which shows that closing the form saved
        // Settings.Default.
        Assert.Equal(chosen, new Settings().VBConnInfoComPort);
    }

    /// <summary>Waits until the device received this message after from.</summary>
    private bool receivedSince(string message, int from) { return Bench.WaitFor(() => device.Received.Substring(from).Contains(message)); }

    [Fact]
    public void ReconnectingTheManikinKeepsTheBridgingRunning()
    {
        using (var driver = new ScreenDriver())
        {
            click("Reconnect manikin");
            // No message box means the reconnect raised no error.
            Assert.Empty(driver.MessageBoxes);
        }
        int mark = device.Received.Length;
        Bench.SetManikinValue("heartRate", "95");
        // A manikin value sent after the reconnect still reaching the device as [HR]95 shows the
        // bridging was not stopped.
        Assert.True(receivedSince("[HR]95", mark));
    }

    [Fact]
    public void RestartingTheVitalsBridgeStartsItAgain()
    {
        // The mark is taken before the click, so both [ENABLE] and [HR]95 must come from after the
        // restart.
        int mark = device.Received.Length;
        click("Restart VitalsBridge");
        Assert.True(receivedSince("[ENABLE]", mark));
        Assert.True(Bench.WaitFor(() => status.Contains("Started")), status);
        Bench.SetManikinValue("heartRate", "95");
        Assert.True(receivedSince("[HR]95", mark), device.Received.Substring(mark));
    }

    [Fact]
    public void ANewSpO2CalibrationIsSavedSelectedAndSent()
    {
        calType.SelectedItem = "SpO2";
        calNames.SelectedItem = "(New Calibration)";
        control<TextBox>(t => !t.Multiline).Text = "Adult 1";
        // The user matches each target with ratio 400 - 3 x SpO2 on the slider (0 is ratio 250, 100 is ratio 1).
        using (new ScreenDriver(spo2 => (int)Math.Round((25000 - 100 * (400 - 3 * spo2)) / 249)))
        {
            // For a target of 98 the driver computes 400 - 294 = 106, then (25000 - 10600) / 249 =
            // 57.83, and sets the slider to 58.
            click("Calibrate");
        }
        // The new calibration is written to Devices.xml in the folder Bench.Prepare returned.
        Assert.Contains("Type=\"Adult 1\"", File.ReadAllText(Path.Combine(folder, "Devices.xml")));
        Assert.Contains("Adult 1", calNames.Items.Cast<string>());
        Assert.Equal("Adult 1", calNames.SelectedItem);

        // The SpO2 of 98 is sent through the new curve, and through the default one once that is chosen again.
        int mark = device.Received.Length;
        Bench.SetManikinValue("SaO2", "98.2");
        // A range rather than one value, so small differences in how the new curve is fitted still
        // pass.
        Assert.InRange(nextReceived("[SPO2]", mark), 104, 108);
        mark = device.Received.Length;
        calNames.SelectedItem = "Default (Nellcor generic)";
        Bench.SetManikinValue("SaO2", "97.9");
        // Choosing the default calibration again changes the value sent for nearly the same SpO2.
        Assert.Equal(47, nextReceived("[SPO2]", mark));
    }

    [Fact]
    public void ATemperatureCalibrationIsUsedAndCanBeRemoved()
    {
        calType.SelectedItem = "Temperature";
        calNames.SelectedItem = "(New Calibration)";
        control<TextBox>(t => !t.Multiline).Text = "Probe 2";
        // The monitor reads one degree above each target (slider 0..250 is 16..55 deg. C).
        using (new ScreenDriver(set => (int)Math.Round((set - 1 - 16) * 250 / 39)))
        {
            // For a target of 37 the driver computes (37 - 1 - 16) x 250 / 39 = 128.2 and sets the
            // slider to 128.
            click("Calibrate");
        }
        Assert.Equal("Probe 2", calNames.SelectedItem);
        // The name box is expected to be emptied once the calibration is saved.
        Assert.Equal("", control<TextBox>(t => !t.Multiline).Text);
        int mark = device.Received.Length;
        Bench.SetManikinValue("peripheralTemperature", "36.6");
        // Because the monitor read one degree high, the calibration sends about one degree below
        // the manikin's 36.6.
        Assert.InRange(nextReceived("[T1]", mark), 35.4, 35.8);

        click("Remove");
        Assert.DoesNotContain("Probe 2", calNames.Items.Cast<string>());
        // Removing the selected calibration falls back to Default, both in the list and in
        // Devices.xml.
        Assert.Equal("Default", calNames.SelectedItem);
        Assert.DoesNotContain("Probe 2", File.ReadAllText(Path.Combine(folder, "Devices.xml")));

        // The default calibration stays.
        click("Remove");
        // Remove on Default leaves it both in the list and in the file.
        Assert.Contains("Default", calNames.Items.Cast<string>());
        Assert.Contains("Type=\"Default\"", File.ReadAllText(Path.Combine(folder, "Devices.xml")));
    }
}
