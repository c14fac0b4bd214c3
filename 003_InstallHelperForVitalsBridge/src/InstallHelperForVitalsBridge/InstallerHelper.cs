using System;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel;
using System.Configuration.Install;
using NetFwTypeLib;
using System.Windows.Forms;
using System.Drawing;
using System.Diagnostics;
using System.Collections;

namespace InstallHelperForVitalsBridge
{
    /// <summary>
    /// Picked up by the setup's custom install actions because of RunInstaller(true); adds the
    /// firewall rule after install and removes it before uninstall.
    /// </summary>
    [RunInstaller(true)]
    public class InstallerHelper: Installer
    {
        /// <summary>
        /// The rule is added and removed by this name, so both must use the same string or
        /// uninstall leaves the rule behind.
        /// </summary>
        private string ruleName = "VitalsBridge";

        public InstallerHelper()
        {
        }

        private void addFWRule()
        {
            try
            {
                // Create a Rule Object. 
                Type classType = Type.GetTypeFromProgID("HNetCfg.FWRule");
                // INetFwRule2 is accepted by Rules.Add because it derives from INetFwRule.
                INetFwRule2 rule = (INetFwRule2)Activator.CreateInstance(classType);
                rule.Name = ruleName;
                rule.Action = NET_FW_ACTION_.NET_FW_ACTION_ALLOW;
                // Protocol takes the IANA protocol number, and 17 is UDP.
                rule.Protocol = 17; // UDP
                rule.Enabled = true;
                rule.LocalPorts = "14996";
                // 0x7fffffff sets every profile bit, so the rule applies on domain, private and
                // public networks alike.
                rule.Profiles = 0x7fffffff;

                // Create new instance to avoid "RPC Server Unavailable" exception
                INetFwPolicy2 policy2 = (INetFwPolicy2)Activator.CreateInstance(Type.GetTypeFromProgID("HNetCfg.FwPolicy2"));
                // Add the Rule to the Firewall. 
                policy2.Rules.Add(rule);

            }
            catch
            {
                // Any failure while creating or adding the rule lands here, and installation still
                // goes on; the user is only told to open the port by hand.
                TopMostMessageBox.Show("Cannot automatically whitelist UDP port 14996. Are you running an older version " +
                    "of Windows Firewall? You may need to manually allow UDP port 14996 in the Windows Firewall " +
                    "configuration.", "Firewall Rule Not Created.", MessageBoxButtons.OK);
            }
        }



        /// <summary>
        /// The rule is added before the restart prompt, so it already exists if the user chooses to
        /// restart.
        /// </summary>
        protected override void OnAfterInstall(IDictionary savedState)
        {
            addFWRule();

            base.OnAfterInstall(savedState);

            // Only a Yes answer restarts; shutdown waits 5 seconds before rebooting.
            if (TopMostMessageBox.Show("Software installation complete.  It is recommended that you restart Windows " +
                "before using the VitalsBridge software.  Restart now?", "Restart Windows?", MessageBoxButtons.YesNo) == DialogResult.Yes) Process.Start("shutdown.exe", "-r -t 5");

        }

        /// <summary>
        /// Errors are swallowed, so uninstall goes on even if the rule was already deleted or the
        /// firewall cannot be reached.
        /// </summary>
        protected override void OnBeforeUninstall(IDictionary savedState)
        {
            try
            {
                // Create new instance to avoid "RPC Server Unavailable" exception
                INetFwPolicy2 policy2 = (INetFwPolicy2)Activator.CreateInstance(Type.GetTypeFromProgID("HNetCfg.FwPolicy2"));
                // Remove the Rule from the Firewall. 
                policy2.Rules.Remove(ruleName);
            }
            catch
            {
            }

            base.OnBeforeUninstall(savedState);
        }
    }



/// <summary>
/// Shows a MessageBox that is guaranteed to be in the foreground.
/// </summary>
public static class TopMostMessageBox
{
    /// <summary>
    /// Shows a System.Windows.Forms.MessageBox.
    /// </summary>
    /// <param name="message">The message text.</param>
    /// <returns></returns>
    public static DialogResult Show(string message)
    {
        return TopMostMessageBox.Show(message, string.Empty, MessageBoxButtons.OK);
    }
    /// <summary>
    /// Shows a System.Windows.Forms.MessageBox.
    /// </summary>
    /// <param name="message">The message text.</param>
    /// <param name="title">The message title.</param>
    /// <returns></returns>
    public static DialogResult Show(string message, string title)
    {
        return TopMostMessageBox.Show(message, title, MessageBoxButtons.OK);
    }
    /// <summary>
    /// Shows a System.Windows.Forms.MessageBox.
    /// </summary>
    /// <param name="message">The message text.</param>
    /// <param name="title">The message title.</param>
    /// <param name="buttons">The message buttons.</param>
    /// <returns></returns>
    public static DialogResult Show(string message, string title, MessageBoxButtons buttons)
    {
        // A MessageBox has no TopMost option of its own, so it is given a hidden topmost owner
        // form.
        Form topmostForm = new Form();

        // Make it tiny and place it outside the visible screen
        topmostForm.Size = new Size(1, 1);
        topmostForm.StartPosition = FormStartPosition.Manual;
        Rectangle rect = SystemInformation.VirtualScreen;
        // The form is placed past the far edge of the virtual screen so its 1x1 window stays out
        // of sight.
        topmostForm.Location = new Point(rect.Bottom + 10, rect.Right + 10);
        topmostForm.Show();

        // Make sure it is on top of all other windows
        topmostForm.Focus();
        topmostForm.BringToFront();
        topmostForm.TopMost = true;

        // Show the MessageBox with topmostForm as the owner
        DialogResult result = MessageBox.Show(topmostForm, message, title, buttons);
        // The owner form is disposed only after the modal box closes.
        topmostForm.Dispose();
        return result;
    }
}

}
