using System;
using System.Diagnostics;
using System.IO;

/// <summary>
/// Runs the VitalsBridge stand-in (stubs/VitalsBridgeSim) as the tests' peer and collects what it prints.
/// </summary>
sealed class DeviceStandIn : IDisposable
{
    private readonly Process process;
    private readonly System.Text.StringBuilder received = new System.Text.StringBuilder();

    public DeviceStandIn(string args = "VB1 127.0.0.2 2.2.17 e")
    {
        string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VitalsBridgeSim.exe");
        process = Process.Start(new ProcessStartInfo("mono", "\"" + exe + "\" " + args)
        {
            UseShellExecute = false,
            RedirectStandardOutput = true
        });
        process.StandardOutput.ReadLine();   // its banner: it is listening
        new System.Threading.Thread(() =>
        {
            string line;
            while ((line = process.StandardOutput.ReadLine()) != null)
                lock (received) received.AppendLine(line);
        }) { IsBackground = true }.Start();
    }

    /// <summary>Every message the device received so far, one a line.</summary>
    public string Received
    {
        get { lock (received) return received.ToString(); }
    }

    public void Dispose()
    {
        process.Kill();
        process.WaitForExit();
    }
}
