/*
 * Lets the user pick one SimMan 3G manikin and one VitalsBridge from lists filled by two network
 * searches, then connects both. The constructor subscribes one shared handler to both connections'
 * server-list events and starts a timer whose first tick starts both searches. Each event adds new
 * names to the list that matches the sender's connection type. Connect stops the searches,
 * connects the manikin and then the VitalsBridge, and closes with OK. Closing the form in any way
 * unsubscribes the handler and stops the searches.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using SimMan3GVitalsBridge.Common;

namespace SimMan3GVitalsBridge
{
    /// <summary>
    /// Lists the manikins and the VitalsBridges that answer the searches. DialogResult is OK only
    /// after both the chosen manikin and the chosen VitalsBridge are connected.
    /// </summary>
    public class LoginForm : Form
    {
        private ManikinConnectionController manikinConnCont;
        private VBConnectionController vitalsBridgeConnCont;
        private EventHandler serverListEventHandler;
        private bool searching;

        private Button connectButton;
        private Button closeButton;
        private ListBox manikinLB;
        private ListBox vitalsBridgeLB;
        private Timer searchStartTimer;

        public LoginForm(ref ManikinConnectionController manikinConnCont, ref VBConnectionController vitalsBridgeConnCont)
        {
            this.manikinConnCont = manikinConnCont;
            this.vitalsBridgeConnCont = vitalsBridgeConnCont;

            // Kept in a field so the same delegate can be removed when the form closes.
            serverListEventHandler = new EventHandler(serverListHasBeenUpdated);
            manikinConnCont.connection.serverListUpdatedEvent += serverListEventHandler;
            vitalsBridgeConnCont.connection.serverListUpdatedEvent += serverListEventHandler;
            InitializeComponent();
            // The searches start on the first tick, once the form is running.
            searchStartTimer.Start();
        }

        /// <summary>
        /// Fills the list of the connection that raised the event; it may come on another thread.
        /// </summary>
        private void serverListHasBeenUpdated(object sender, EventArgs e)
        {
            // Invoke runs this method again on the UI thread with the same arguments, and any
            // exception it throws is swallowed. The early return keeps the calling thread from
            // touching the controls.
            if (this.InvokeRequired)
            {
                try
                {
                    this.Invoke(new EventHandler(serverListHasBeenUpdated), new object[] { sender, e });
                }
                catch (Exception)
                {
                }
                return;
            }
            Connection serverConnection = sender as Connection;
            // The sender's connType chooses the list, so one handler serves both connections; a
            // sender that is not a Connection leaves serverConnection null and throws here.
            ListBox sourceLB = serverConnection.connType == ConnectionType.SimMan3GManikin ? manikinLB : vitalsBridgeLB;

            sourceLB.BeginUpdate();
            // ToArray copies the names before iterating, and the Contains check skips names
            // already listed, so repeated updates only add new servers; this method never removes
            // a name.
            foreach (string serverName in serverConnection.getServerNameList().ToArray())
            {
                if (!sourceLB.Items.Contains(serverName))
                {
                    sourceLB.Items.Add(serverName);
                }
                // Selects the first entry as soon as one exists, so Connect works without a click;
                // an existing choice is left alone.
                if (sourceLB.SelectedItem == null && sourceLB.Items.Count > 0)
                {
                    sourceLB.SelectedIndex = 0;
                }
            }
            sourceLB.EndUpdate();
        }

        private void stopSearches()
        {
            manikinConnCont.searchForServers(false);
            vitalsBridgeConnCont.searchForServers(false);
        }

        private void connectButton_Click(object sender, EventArgs e)
        {
            try
            {
                if (manikinLB.SelectedItem == null)
                {
                    MessageBox.Show("Please select a SimMan 3G manikin.");
                    return;
                }
                if (vitalsBridgeLB.SelectedItem == null)
                {
                    MessageBox.Show("Please select a VitalsBridge server.");
                    return;
                }

                // The searches are stopped first: the VitalsBridge association binds the port the
                // search listens on.
                stopSearches();
                manikinConnCont.connect(manikinLB.SelectedItem as string);
                vitalsBridgeConnCont.connect(vitalsBridgeLB.SelectedItem as string);

                // DialogResult is set to OK only after both connect calls return. If either one
                // throws, the catch shows the message and stops the searches, and the form stays
                // open.
                DialogResult = DialogResult.OK;
                this.Close();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
                stopSearches();
            }
        }

        private void closeButton_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        private void LoginForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Removes the same delegate instance that the constructor added, so the connections
            // stop calling into this form.
            manikinConnCont.connection.serverListUpdatedEvent -= serverListEventHandler;
            vitalsBridgeConnCont.connection.serverListUpdatedEvent -= serverListEventHandler;
            stopSearches();
        }

        private void searchStartTimer_Tick(object sender, EventArgs e)
        {
            // The flag and the Stop call make the searches start only once, even if another tick
            // was already queued.
            if (!searching)
            {
                searching = true;
                searchStartTimer.Stop();
                manikinConnCont.searchForServers(true);
                vitalsBridgeConnCont.searchForServers(true);
            }
        }

        private ListBox listBox(int x)
        {
            return new ListBox { Location = new Point(x, 40), Size = new Size(286, 160), BackColor = Color.WhiteSmoke };
        }

        private void InitializeComponent()
        {
            this.searchStartTimer = new Timer();
            this.manikinLB = listBox(18);
            this.vitalsBridgeLB = listBox(322);
            this.connectButton = new Button { Text = "&Connect", Location = new Point(18, 215), Size = new Size(112, 30) };
            this.closeButton = new Button { Text = "C&lose", Location = new Point(496, 215), Size = new Size(112, 30), DialogResult = DialogResult.Cancel };

            this.connectButton.Click += new EventHandler(this.connectButton_Click);
            this.closeButton.Click += new EventHandler(this.closeButton_Click);
            this.searchStartTimer.Tick += new EventHandler(this.searchStartTimer_Tick);
            this.FormClosing += new FormClosingEventHandler(this.LoginForm_FormClosing);

            this.Controls.AddRange(new Control[] {
                new Label { Text = "Select SimMan 3G:", Location = new Point(18, 15), AutoSize = true, ForeColor = Color.LightSkyBlue },
                new Label { Text = "Select VitalsBridge:", Location = new Point(322, 15), AutoSize = true, ForeColor = Color.LightSkyBlue },
                manikinLB, vitalsBridgeLB, connectButton, closeButton });
            this.AcceptButton = this.connectButton;
            this.CancelButton = this.closeButton;
            this.BackColor = Color.FromArgb(51, 51, 51);
            this.ClientSize = new Size(626, 260);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.ShowIcon = false;
            this.Text = "Connect SimMan 3G and VitalsBridge";
        }
    }
}
