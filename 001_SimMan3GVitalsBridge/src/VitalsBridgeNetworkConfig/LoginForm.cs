/*
 * Dialog that lists VitalsBridge servers found by a VBConnectionController and connects to the one
 * the user picks. The constructor subscribes to the controller connection's server-list event and
 * starts a timer whose first tick starts the search. Each list update adds new names to the list
 * box on the UI thread. Connect stops the search, connects by the selected name, stores the
 * resulting connection info in application settings and closes with DialogResult.OK. Every way of
 * closing the form unsubscribes the handler and stops the search.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using SimMan3GVitalsBridge.Common;
using VitalsBridgeNetworkConfig.Properties;

namespace VitalsBridgeNetworkConfig
{
    public class LoginForm : Form
    {
        private VBConnectionController vitalsBridgeConnCont;
        private EventHandler serverListEventHandler;
        /// <summary>
        /// Guards the timer tick so that the search is started only once.
        /// </summary>
        private bool searching;

        private IContainer components;
        private Button connectButton;
        private Button closeButton;
        private ListBox vitalsBridgeLB;
        private Label label1;
        private Button helpBtn;
        private Timer searchStartTimer;
        
        /// <summary>
        /// Creates an instance of the LoginForm class.  A user selects which VitalsBridge servers to connect.
        /// </summary>
        /// <param name="vitalsBridgeConnCont">The VitalsBridge Connection Controller responsible for managing multiple connections</param>
        public LoginForm(VBConnectionController vitalsBridgeConnCont)
        {
            //Intialization of Variable
            this.vitalsBridgeConnCont = vitalsBridgeConnCont;

            // Kept in a field so that FormClosing removes the same delegate that is added here.
            serverListEventHandler = new EventHandler(serverListHasBeenUpdated);

            vitalsBridgeConnCont.connection.serverListUpdatedEvent += serverListEventHandler;
            InitializeComponent();
            // The search waits for the first timer tick, which fires on the UI thread once the
            // message loop runs, not in the constructor.
            searchStartTimer.Start();
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
        }
        
        /// <summary>
        /// This callback gets fired when the server list has been updated.  It simply updates the GUI with 
        /// each server.
        /// </summary>
        /// <param name="sender">Object that fired updated list event</param>
        /// <param name="e">Not Used</param>
        private void serverListHasBeenUpdated(object sender, EventArgs e)
        {
            // The event may be raised from another thread, so the call is re-posted to the UI
            // thread with the same arguments. Any exception from Invoke, such as one during
            // closing, is ignored and that update is dropped.
            if (this.InvokeRequired)
            {
                try
                {
                    this.Invoke(new ServerListUpdatedHandler(serverListHasBeenUpdated), new object[] { sender, e });
                }
                catch (Exception)
                {
                }
            }
            else
            {
                Connection serverConnection = sender as Connection;
                ListBox sourceLB = null;

                // Only updates from a VitalsBridge-type connection are shown; other senders return
                // without changes.
                if (serverConnection.connType == ConnectionType.VitalsBridge)
                {
                    sourceLB = vitalsBridgeLB;
                }
                else
                {
                    return;
                }

                sourceLB.BeginUpdate();
                // Names are only ever added, never removed, so a server that leaves the list stays
                // visible.
                foreach (string serverName in serverConnection.getServerNameList())
                {
                    if (!sourceLB.Items.Contains(serverName))
                    {
                        sourceLB.Items.Add(serverName);
                    }
                    // The first entry is selected automatically once one exists, so Connect works
                    // without a click and a choice the user already made is kept.
                    if (sourceLB.SelectedItem == null && sourceLB.Items.Count > 0)
                    {
                        sourceLB.SelectedIndex = 0;
                    }
                }
                sourceLB.EndUpdate();

            }
        }

        private void connectButton_Click(object sender, EventArgs e)
        {
            try
            {                
                if (vitalsBridgeLB.SelectedItem == null)
                {
                    MessageBox.Show("Please select a VitalsBridge server.");
                            return;
                }

                // Searching stops before connecting, so the list does not change while the
                // selected name is used.
                vitalsBridgeConnCont.searchForServers(false);

                vitalsBridgeConnCont.connect(vitalsBridgeLB.SelectedItem as string);

                // The info is read back from the controller's connection after connect. If it is
                // null, an exception goes to the catch, which shows its message and keeps the
                // dialog open.
                VitalsBridgeConnectionInfo vbInfo = vitalsBridgeConnCont.connection.serverInfo;
                if (vbInfo == null)
                {
                    Console.WriteLine("vb Srver Info is null!!!");
                    throw new Exception("No connection information for " + vitalsBridgeLB.SelectedItem);
                }

                // Save settings                
                Settings.Default.VBConnInfoIP = vbInfo.ipAddress.ToString();
                // By VitalsBridgeConnectionInfo's constructors, a serial link saves the text of
                // IPAddress.None as its IP, and an IP link saves "none" as its port. The comm type
                // is stored as its numeric enum value.
                Settings.Default.VBConnInfoName = vbInfo.serverName;
                Settings.Default.VBConnInfoSource = (uint)vbInfo.commSource;
                Settings.Default.VBConnInfoComPort = vbInfo.serialPort;

                // The result is set before Close so the caller sees OK; the Close button's own
                // DialogResult is Cancel.
                DialogResult = DialogResult.OK;
                this.Close();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
                // This stops the search again as the other paths do, and the timer that started it
                // is already stopped, so no new servers are listed after a failed connect.
                vitalsBridgeConnCont.searchForServers(false);
            }
        }

        private void closeButton_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// Runs on every way of closing, including Connect, the Close button, Escape through
        /// CancelButton, and the title bar.
        /// </summary>
        private void LoginForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            vitalsBridgeConnCont.connection.serverListUpdatedEvent -= serverListEventHandler;
            vitalsBridgeConnCont.searchForServers(false);	// Makes sure the server broadcast is stopped if for any reason it is still running.
        }

        private void helpBtn_Click(object sender, EventArgs e)
        {
            MessageBox.Show("Before running this program, ensure the following:\r\n" +
                "  1. Ethernet cable is connected between VitalsBridge and Manikin\r\n" +
                "  2. The Manikin is on and breathing.\r\n" +
                "  3. The VitalsBridge is powered on.\r\n" +
                "  4. The green LED indicator next to the Ethernet symbol is on.\r\n\r\n" +
                "If steps 1-3 have been performed but no Ethernet LED light is on (step 4), try:\r\n" +
                "  5. Power cycle the VitalsBridge and repeat steps 1-4.\r\n\r\n" +
                "If step 5 is unsuccessful, try:\r\n" + 
                "  6. Power off Manikin (wait for complete power down).\r\n" +
                "  7. Power off VitalsBridge.\r\n" +
                "  8. Power on Manikin, wait until visible breathing is observed.\r\n" +
                "  9. Power on VitalsBridge.\r\n" +
                "  10. Wait for Ethernet LED light to turn on.\r\n\r\n", "VitalsBridge Network Configuration Connection Help",
                MessageBoxButtons.OK, MessageBoxIcon.Question);
        }

        private void searchStartTimer_Tick(object sender, EventArgs e)
        {
            if (!searching)
            {
                searching = true;
                vitalsBridgeConnCont.searchForServers(true);
                // The timer is stopped after the first tick that starts the search, so it acts as
                // a one-shot deferred start.
                searchStartTimer.Stop();
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new Container();
            this.connectButton = new Button();
            this.closeButton = new Button();
            this.vitalsBridgeLB = new ListBox();
            this.label1 = new Label();
            this.helpBtn = new Button();
            this.searchStartTimer = new Timer(this.components);
            this.SuspendLayout();
            // 
            // connectButton
            // 
            this.connectButton.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            this.connectButton.Location = new Point(18, 246);
            this.connectButton.Margin = new Padding(4, 5, 4, 5);
            this.connectButton.Name = "connectButton";
            this.connectButton.Size = new Size(112, 35);
            this.connectButton.TabIndex = 1;
            this.connectButton.Text = "&Connect";
            this.connectButton.UseVisualStyleBackColor = true;
            this.connectButton.Click += new EventHandler(this.connectButton_Click);
            // 
            // closeButton
            // 
            this.closeButton.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            this.closeButton.DialogResult = DialogResult.Cancel;
            this.closeButton.Location = new Point(194, 246);
            this.closeButton.Margin = new Padding(4, 5, 4, 5);
            this.closeButton.Name = "closeButton";
            this.closeButton.Size = new Size(112, 35);
            this.closeButton.TabIndex = 2;
            this.closeButton.Text = "C&lose";
            this.closeButton.UseVisualStyleBackColor = true;
            this.closeButton.Click += new EventHandler(this.closeButton_Click);
            // 
            // vitalsBridgeLB
            // 
            this.vitalsBridgeLB.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.vitalsBridgeLB.BackColor = Color.WhiteSmoke;
            this.vitalsBridgeLB.Font = new Font("Microsoft Sans Serif", 9F, FontStyle.Regular, GraphicsUnit.Point, 0);
            this.vitalsBridgeLB.FormattingEnabled = true;
            this.vitalsBridgeLB.ItemHeight = 22;
            this.vitalsBridgeLB.Location = new Point(18, 60);
            this.vitalsBridgeLB.Margin = new Padding(4, 5, 4, 5);
            this.vitalsBridgeLB.Name = "vitalsBridgeLB";
            this.vitalsBridgeLB.Size = new Size(286, 158);
            this.vitalsBridgeLB.TabIndex = 3;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Font = new Font("Microsoft Sans Serif", 10F, FontStyle.Regular, GraphicsUnit.Point, 0);
            this.label1.ForeColor = Color.LightSkyBlue;
            this.label1.Location = new Point(18, 28);
            this.label1.Margin = new Padding(4, 0, 4, 0);
            this.label1.Name = "label1";
            this.label1.Size = new Size(182, 25);
            this.label1.TabIndex = 5;
            this.label1.Text = "Select VitalsBridge:";
            // 
            // helpBtn
            // 
            this.helpBtn.Location = new Point(279, 15);
            this.helpBtn.Margin = new Padding(2, 2, 2, 2);
            this.helpBtn.Name = "helpBtn";
            this.helpBtn.Size = new Size(30, 32);
            this.helpBtn.TabIndex = 9;
            this.helpBtn.Text = "?";
            this.helpBtn.UseVisualStyleBackColor = true;
            this.helpBtn.Click += new EventHandler(this.helpBtn_Click);
            // 
            // searchStartTimer
            // 
            this.searchStartTimer.Tick += new EventHandler(this.searchStartTimer_Tick);
            // 
            // LoginForm
            // 
            this.AcceptButton = this.connectButton;
            this.AutoScaleDimensions = new SizeF(9F, 20F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.BackColor = Color.FromArgb(51, 51, 51);
            this.CancelButton = this.closeButton;
            this.ClientSize = new Size(324, 300);
            this.Controls.Add(this.helpBtn);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.vitalsBridgeLB);
            this.Controls.Add(this.closeButton);
            this.Controls.Add(this.connectButton);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.Margin = new Padding(4, 5, 4, 5);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "LoginForm";
            this.ShowIcon = false;
            this.Text = "Select VitalsBridge (v2.0)";
            this.FormClosing += new FormClosingEventHandler(this.LoginForm_FormClosing);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        /// <summary>
        /// Has the same signature as EventHandler, so Invoke can re-enter serverListHasBeenUpdated
        /// with the original arguments.
        /// </summary>
        private delegate void ServerListUpdatedHandler(object sender, EventArgs e);	// Used with Invoke
    }
}
