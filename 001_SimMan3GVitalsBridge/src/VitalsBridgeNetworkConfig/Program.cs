/*
 * Runs the VitalsBridge network setup tool: it shows the login dialog over a VitalsBridge
 * connection controller and saves the per-user settings only when that dialog returns OK.
 */
using System;
using System.Windows.Forms;
using SimMan3GVitalsBridge.Common;
using VitalsBridgeNetworkConfig.Properties;

namespace VitalsBridgeNetworkConfig
{
    static class Program
    {
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            if (new LoginForm(new VBConnectionController()).ShowDialog() == DialogResult.OK)
            {
                Settings.Default.Save();
            }
        }
    }
}
