using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Configuration.Install;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using InstallHelperForVitalsBridge;
using Xunit;

/// <summary>
/// Runs the installer class the way Mono's installutil drives it: it finds the types of the built
/// assembly marked RunInstaller(true) and calls their steps in turn (Mono's own Installer.Install
/// does nothing).
/// </summary>
public class InstallerHelperTests
{
    private static void run(params string[] steps)
    {
        Type found = Assert.Single(typeof(InstallerHelper).Assembly.GetTypes(), type =>
            ((RunInstallerAttribute)Attribute.GetCustomAttribute(type, typeof(RunInstallerAttribute)))?.RunInstaller == true);
        Assert.Equal(typeof(InstallerHelper), found);
        var installer = (Installer)Activator.CreateInstance(found);
        foreach (string step in steps)
        {
            found.GetMethod(step, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public, null,
                new[] { typeof(IDictionary) }, null).Invoke(installer, new object[] { new Hashtable() });
        }
    }

    [Fact]
    public void UninstallFindsTheHelperAndCompletes()
    {
        run("OnBeforeUninstall", "Uninstall", "OnAfterUninstall");
    }

    [Fact]
    public void InstallAsksToAllowThePortByHandAndToRestart()
    {
        // There is no COM here, so the firewall rule cannot be added; the user is asked to allow
        // the port by hand, then whether to restart: the answer is No.
        var captions = new List<string>();
        var answer = new Timer { Interval = 200 };
        answer.Tick += (s, e) =>
        {
            foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm").ToList())
            {
                captions.Add(box.Text);
                box.Controls.OfType<Button>().Last(b => b.Text.Contains("No") || b.Text.Contains("OK")).PerformClick();
            }
        };
        answer.Start();
        run("OnBeforeInstall", "Install", "OnAfterInstall", "Commit");
        answer.Dispose();
        Assert.Equal(new[] { "Firewall Rule Not Created.", "Restart Windows?" }, captions);
    }
}
