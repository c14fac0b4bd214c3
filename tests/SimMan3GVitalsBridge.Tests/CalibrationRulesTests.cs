using System.IO;
using SimMan3GVitalsBridge;
using Xunit;

public class CalibrationRulesTests
{
    [Fact]
    public void CalListKeepsTheDefaultFirstAndTheNewEntryLast()
    {
        var list = new CalListModel("Default");
        list.add("A");
        list.add("B", true);
        Assert.Equal(new[] { "Default", "A", "B", "(New Calibration)" }, list.calNames);
        Assert.Equal(new[] { "A", "B" }, list.customCalNames);
        Assert.Equal("B", list.selectedCalibration);

        // Removing the selected last custom entry steps the selection back.
        list.remove("B");
        Assert.Equal("A", list.selectedCalibration);
        list.selectedCalibration = "Default";
        Assert.Throws<CalException>(() => list.selectedCalibration = "(New Calibration)");
        Assert.Throws<CalException>(() => list.remove("Default"));
        Assert.Throws<CalException>(() => list.remove("missing"));
    }

    [Fact]
    public void TheDefaultCurvesAreFittedFromDevicesXml()
    {
        string devices = Path.Combine(Bench.Prepare(), "Devices.xml");
        // A device with no calibrations of its own lists the defaults.
        var spo2 = new SpO2DeviceInfo("VB1", devices);
        Assert.Equal("Default (Nellcor generic)", spo2.selectedCal);
        Assert.Equal(4, spo2.spO2ScaleFactor);
        Assert.Equal(76.0, spo2.getSpO2Ratio(90), 3);
        Assert.Equal(148.0, spo2.getSpO2Ratio(70), 3);

        Assert.Equal(37.0, new TemperatureDeviceInfo("VB1", devices).getCorrectedTemperature(37), 3);
        var co2 = new CO2DeviceInfo("VB1", devices);
        Assert.True(co2.getCO2Target(40) > co2.getCO2Target(20));
        Assert.Equal(0.3, co2.getCO2Target(30), 2);
    }

    [Fact]
    public void PositivePressureRateComesFromBreathStateChanges()
    {
        var ventilation = new PosPressVentilation();
        ulong t = 0;
        // One breath: inspiration (1) for 2 s, then expiration (2) for 2 s, then the next inspiration.
        bool updated = false;
        foreach (int state in new[] { 1, 2, 1 })
        {
            for (int i = 0; i < 25; i++)
            {
                updated = ventilation.posPressRespRateUpdated(state, 80, t += 80);
                if (updated) break;
            }
        }
        Assert.True(updated);
        // 60000 / 4080 ms is 14.7 a minute, averaged with the 0 before the first breath.
        Assert.Equal(7.35, ventilation.respRate, 2);
        ventilation.reset();
        Assert.Equal(0, ventilation.respRate);
    }
}
