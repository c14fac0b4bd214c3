using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using SimMan3GVitalsBridge;
using SimMan3GVitalsBridge.Common;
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

        // Removing an entry before the selected one keeps the selected name; clearing selects the default.
        list.add("B");
        list.add("C");
        list.selectedCalibration = "B";
        list.remove("A");
        Assert.Equal("B", list.selectedCalibration);
        list.clear();
        Assert.Equal("Default", list.selectedCalibration);
    }

    /// <summary>A calibration of no device type, to reach the points filled in between measured ones.</summary>
    private class Points : DeviceInfo
    {
        public Points() : base("VB1", "", "", "", "") { }
        protected override void buildCalList() { }
        protected override void calCurveFit() { }
        public override string calCoeffs { get { return ""; } }
        public List<NumericPair<double>> between(params double[] xy)
        {
            var sorted = Enumerable.Range(0, xy.Length / 2).Select(i => new NumericPair<double>(xy[2 * i], xy[2 * i + 1])).ToList();
            return addLinearPoints(sorted, 2);
        }
    }

    [Fact]
    public void PointsAreFilledInOnceBetweenMeasuredOnes()
    {
        Assert.Equal(new[] { 0.0, 5, 10, 15, 20 }, new Points().between(0, 0, 10, 20, 20, 0).Select(p => p.item1));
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

        // Below a lowest point whose flow is nearly zero, the zero-CO2 point takes the 0.005 floor, so the curve stays above zero.
        File.WriteAllText(devices, "<Devices>\n<Device ID=\"Default\">\n<Calibration Name=\"CO2\" Type=\"Default\">\n<NumCoeffs>3</NumCoeffs>\n<CalData NumPoints=\"2\">\n"
            + "<CalPoint Val_mmHg=\"20\" FlowVal=\"0.02\">1</CalPoint>\n<CalPoint Val_mmHg=\"40\" FlowVal=\"0.1\">2</CalPoint>\n</CalData>\n</Calibration>\n</Device>\n</Devices>");
        Assert.True(new CO2DeviceInfo("VB1", devices).getCO2Target(0) > 0);

        // A last calibration point without its index fails instead of reading on past the end of the file.
        File.WriteAllText(devices, "<Devices>\n<Device ID=\"Default\">\n<Calibration Name=\"Temperature\" Type=\"Default\">\n<NumCoeffs>2</NumCoeffs>\n<CalData NumPoints=\"1\">\n"
            + "<CalPoint Set_Deg_C=\"25\" Meas_Deg_C=\"25\" />\n</CalData>\n</Calibration>\n</Device>\n</Devices>");
        Task<TemperatureDeviceInfo> reading = Task.Run(() => new TemperatureDeviceInfo("VB1", devices));
        Assert.True(((IAsyncResult)reading).AsyncWaitHandle.WaitOne(5000), "still reading");
        Assert.True(reading.IsFaulted);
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
        // 60000 / 4080 ms is 14.7 a minute.
        Assert.Equal(14.7, ventilation.respRate, 1);
        ventilation.reset();
        Assert.Equal(0, ventilation.respRate);
    }
}
