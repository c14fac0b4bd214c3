/*
 * Main resets the VitalsBridge connection settings, creates the manikin and VitalsBridge
 * connection controllers, and shows a login dialog that receives both of them by reference. Only
 * when the dialog returns OK and both connections report connected does Main copy the VitalsBridge
 * server details into the settings and run MainForm on the manikin connection. Exceptions from the
 * login stage and from Main are each shown in a message box, after which Main returns and the
 * program ends.
 */
using System;
using System.Windows.Forms;
using SimMan3GVitalsBridge.Common;
namespace SimMan3GVitalsBridge {
    static class Program {
        /// <summary>
        /// Shared by Main and connectToServers; Main creates both before the login dialog sees
        /// them.
        /// </summary>
        static VBConnectionController vitalsBridgeConnController;
        static ManikinConnectionController manikinConnController;
        private static bool connectToServers() {
            try {
                    // Passed by ref, so the form may replace either controller; the static fields
                    // are read only after the dialog closes.
                    LoginForm login_form = new LoginForm(ref manikinConnController, ref vitalsBridgeConnController);
                
                    DialogResult dialog_result = login_form.ShowDialog();
                    if (dialog_result == DialogResult.OK) {
                        // An OK result with either connection down is still treated as a failed
                        // login.
                        if(manikinConnController.connection.connected && vitalsBridgeConnController.connection.connected) {
                            return true;
                        }                   
                    }
                    return false;
            } catch (Exception except) {
                MessageBox.Show("Exception: " + except.Message + (except.InnerException != null ? "\n\nInnerException: " + except.InnerException.Message : ""));
                // The message has been shown; Main goes on as after a cancelled dialog.
                return false;
            }
        }

        [STAThread]
        static void Main(string[] args)
        {
            try {
                // Overwrites any loaded values with placeholders; they are replaced below only
                // after a successful login.
                Properties.Settings.Default.VBConnInfoIP = "0.0.0.0";
                Properties.Settings.Default.VBConnInfoName = "vb000000";
                Properties.Settings.Default.VBConnInfoComPort = "none";
                Properties.Settings.Default.VBConnInfoSource = 0;

                Application.EnableVisualStyles();
                Application.SetCompatibleTextRenderingDefault(false);
                // Must exist before connectToServers, which hands both to the login form.
                vitalsBridgeConnController = new VBConnectionController();
                manikinConnController = new ManikinConnectionController();
                if (connectToServers()) {

                    Console.WriteLine("Connecting");
                    VitalsBridgeConnectionInfo vitalsBridgeConnInfo = vitalsBridgeConnController.connection.serverInfo;  

                    // Without the connection's information the program cannot go on; Main's handler
                    // shows why.
                    if (vitalsBridgeConnInfo == null) {
                        Console.WriteLine("vb Srver Info is null!!!");
                        throw new Exception("No connection information for VitalsBridge " + vitalsBridgeConnController.connection.server);
                    }
                    Properties.Settings.Default.VBConnInfoIP = vitalsBridgeConnInfo.ipAddress.ToString();
                    Properties.Settings.Default.VBConnInfoName = vitalsBridgeConnInfo.serverName;
                    // Stored as uint to match the Source setting, which is given 0 above.
                    Properties.Settings.Default.VBConnInfoSource =(uint) vitalsBridgeConnInfo.commSource;
                    Properties.Settings.Default.VBConnInfoComPort = vitalsBridgeConnInfo.serialPort;

                    ManikinConnection manikinConnection = manikinConnController.connection;
                   
                    if (manikinConnection.Equals(null)) {
                        Console.WriteLine("Manikin  is null!!!");
                    }

                    // Application.Run blocks until MainForm closes, so Main ends with the UI.
                    Application.Run(new MainForm(manikinConnection)); //Run MainForm after login and connections are set
                }
            } catch (Exception except) {
                MessageBox.Show("Exception: " + except.Message + (except.InnerException != null ? "\n\nInnerException: " + except.InnerException.Message : ""));
            }
        }
    }
}
