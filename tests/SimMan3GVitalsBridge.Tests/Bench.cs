using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using SimMan3GVitalsBridge;
using SimMan3GVitalsBridge.Common;
using SimMan3GVitalsBridge.Properties;

// Every test here binds UDP port 14996 or shares the program's settings: they run one at a time.
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// Sets the program up the way Program and the login dialog leave it: the chosen VitalsBridge in
/// the settings, Devices.xml and the manikin's values in the working folder (fresh copies).
/// </summary>
static class Bench
{
    /// <summary>
    /// What the tests made stays reachable to the end of the run: a VitalsBridgeDevice's finalizer
    /// disables the device, and a SimMan3GController's stops the polling timer all of them share.
    /// </summary>
    private static readonly List<object> made = new List<object>();

    public static T Keep<T>(T made)
    {
        lock (Bench.made) Bench.made.Add(made);
        return made;
    }

    public static string Prepare(params string[] manikinValues)
    {
        string dir = Path.Combine(Path.GetTempPath(), "vitalsbridge-tests", Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        string output = AppDomain.CurrentDomain.BaseDirectory;
        File.Copy(Path.Combine(output, "Devices.xml"), Path.Combine(dir, "Devices.xml"));
        File.WriteAllLines(Path.Combine(dir, "manikin.txt"), File.ReadAllLines(Path.Combine(output, "manikin.txt")));
        File.AppendAllLines(Path.Combine(dir, "manikin.txt"), manikinValues);
        Environment.CurrentDirectory = dir;
        Environment.SetEnvironmentVariable("MANIKIN_VALUES", Path.Combine(dir, "manikin.txt"));

        Settings.Default.Reset();
        Settings.Default.VBConnInfoIP = "127.0.0.2";
        Settings.Default.VBConnInfoName = "VB1";
        Settings.Default.VBConnInfoSource = (uint)VitalsBridgeCommType.Eth;
        return dir;
    }

    public static void SetManikinValue(string name, string value)
    {
        string path = Environment.GetEnvironmentVariable("MANIKIN_VALUES");
        File.AppendAllText(path, name + "=" + value + Environment.NewLine);
    }

    public static bool WaitFor(Func<bool> condition, int milliseconds = 8000)
    {
        for (int waited = 0; !condition(); waited += 50)
        {
            if (waited > milliseconds) return false;
            System.Windows.Forms.Application.DoEvents();
            Thread.Sleep(50);
        }
        return true;
    }

    /// <summary>Lists the manikins as the login dialog does and connects the first.</summary>
    public static ManikinConnectionController ConnectManikin()
    {
        var manikins = new ManikinConnectionController();
        manikins.searchForServers(true);
        string name = manikins.connection.getServerNameList()[0];
        manikins.searchForServers(false);
        manikins.connect(name);
        return manikins;
    }

    /// <summary>Drives the controller as SimMan3GController's 80 ms timer does, until the device is started.</summary>
    public static VitalsBridgeController StartedController(out long elapsedMsec)
    {
        VitalsBridgeController controller = Keep(VitalsBridgeController.Instantiate());
        long elapsed = 0;
        WaitFor(() => { controller.timeIncrementMsec = 80; elapsed += 80; return controller.getDeviceState(DeviceType.VitalsBridge) == DeviceState.Started; });
        elapsedMsec = elapsed;
        return controller;
    }
}
