/*
 * Runs the main bridging window once a manikin connection exists. The constructor creates the
 * VitalsBridge controller and then a SimMan 3G controller built from it and the manikin
 * connection. A 500 ms timer then repaints the log, the device states and the vitals. Wave
 * checkboxes and offset boxes write straight into the SimMan 3G controller through lambdas.
 * Calibration goes through the VitalsBridge controller: picking a type reloads its names,
 * Calibrate opens the matching form, and the completion handler stores the result. Closing stops
 * the timer, the data requests and the devices, disconnects the manikin and saves the settings.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using SimMan3GVitalsBridge.Properties;

namespace SimMan3GVitalsBridge
{
    /// <summary>
    /// The main window: starts the bridging from the connected manikin to the VitalsBridge, shows
    /// the VitalsBridge log, both devices' state and the vitals, switches waves and offsets, and
    /// opens the calibration screens.
    /// </summary>
    public class MainForm : Form
    {
        /// <summary>
        /// An entry among the calibration names that stands for one not yet named; selecting it
        /// enables the name box instead of selecting a calibration.
        /// </summary>
        private const string NewCalibration = "(New Calibration)";

        private VitalsBridgeController controller;
        private SimMan3GController simMan3GController;

        private TextBox logTB;
        private Label vitalsBridgeLbl;
        private Label manikinLbl;
        private Label vitalsLbl;
        private NumericUpDown t1OffsetUD;
        private NumericUpDown t2OffsetUD;
        private ComboBox calTypeCB;
        private ComboBox calNameCB;
        private TextBox newCalNameTB;
        private Button calibrateBtn;
        private Button removeCalBtn;
        private Timer uiTimer;

        public MainForm(ManikinConnection manikinConnection)
        {
            // The VitalsBridge controller is created first because the SimMan 3G controller is
            // built with it.
            controller = VitalsBridgeController.Instantiate();
            simMan3GController = SimMan3GController.Instantiate(controller, manikinConnection);
            InitializeComponent();
            uiTimer.Start();
        }

        private void uiTimer_Tick(object sender, EventArgs e)
        {
            try
            {
                foreach (string line in controller.getAllNewLogData(DeviceType.VitalsBridge))
                {
                    logTB.AppendText(line + Environment.NewLine);
                }
            }
            catch (InvalidOperationException)
            {
                // The log grew while it was read on the polling thread; the rest comes next tick.
            }

            // A negative level is shown as unknown; any other level is formatted as a percentage,
            // so 0.8 shows as 80%.
            double batt = controller.battLvl;
            vitalsBridgeLbl.Text = "VitalsBridge " + controller.getDeviceName(DeviceType.VitalsBridge) +
                " at " + controller.ipAddrOrComPortName + " (" + controller.dataCommSource + "): " +
                controller.getDeviceState(DeviceType.VitalsBridge) +
                "\r\nBattery: " + (batt < 0 ? "unknown" : batt.ToString("0%")) + (controller.onPwr ? ", on power" : "") +
                "\r\nECG: " + controller.ecgCompatibility +
                (controller.cuffCO2Alert ? "\r\nCheck the NIBP cuff / CO2 supply" : "") +
                (controller.checkSpO2Probe ? "\r\nCheck the SpO2 probe" : "");
            manikinLbl.Text = "SimMan 3G " + simMan3GController.getManikinName() + ": " +
                (simMan3GController.getManikinConnected() ? "connected" : "not connected");

            VitalsSummary v = simMan3GController.getVitalsSummary();
            vitalsLbl.Text = String.Format("HR {0}   SpO2 {1}%   RR {2}   EtCO2 {3} mmHg\r\n" +
                "NIBP {4}/{5} ({6})   PAP {7}/{8} ({9})   PCWP {10}   CVP {11}\r\nT1 {12:0.0}   T2 {13:0.0} deg. C",
                v.heartRate, v.SpO2, v.respRate, v.etCO2, v.sysBP, v.diaBP, v.meanBP,
                v.sysPAP, v.diaPAP, v.meanPAP, v.pcwp, v.cvp, v.temp1, v.temp2);
        }

        private void reconnectBtn_Click(object sender, EventArgs e)
        {
            try
            {
                simMan3GController.attemptReconnectManikin();
            }
            catch (Exception ex)
            {
                MessageBox.Show("Cannot reconnect the manikin: " + ex.Message);
            }
        }

        private void restartBtn_Click(object sender, EventArgs e)
        {
            controller.RestartDevices();
        }

        private void MainForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            // The timer stops first so that no tick reads the controllers while they shut down. A
            // failing disconnect is only printed, so the settings are still saved.
            uiTimer.Stop();
            simMan3GController.stopRequestingSimMan3GData();
            controller.StopDevices();
            try
            {
                simMan3GController.disconnectManikin();
            }
            catch (Exception ex)
            {
                Console.WriteLine("Cannot close the manikin connection: " + ex.Message);
            }
            Settings.Default.Save();
        }

        ///////////////////////  Calibration  /////////////////////

        private void calTypeCB_SelectedIndexChanged(object sender, EventArgs e)
        {
            // The combo entries are SelectedCalType names, so Enum.Parse maps them directly.
            // Calibrate is disabled for CO2 because calibrateBtn_Click has no CO2 branch and would
            // otherwise open the temperature form.
            controller.selectedCalType = (SelectedCalType)Enum.Parse(typeof(SelectedCalType), (string)calTypeCB.SelectedItem);
            calibrateBtn.Enabled = controller.selectedCalType != SelectedCalType.CO2;
            refreshCalList();
        }

        private List<string> allCalNames
        {
            get
            {
                // Every type other than SpO2 and CO2, None included, falls through to the
                // temperature list.
                switch (controller.selectedCalType)
                {
                    case SelectedCalType.SpO2: return controller.spo2AllCalNames;
                    case SelectedCalType.CO2: return controller.co2AllCalNames;
                    default: return controller.temperatureAllCalNames;
                }
            }
        }

        private void refreshCalList()
        {
            // The handler is detached while the list is refilled, so Clear and the reselection do
            // not write a selection back into the controller.
            calNameCB.SelectedIndexChanged -= calNameCB_SelectedIndexChanged;
            calNameCB.Items.Clear();
            try
            {
                calNameCB.Items.AddRange(allCalNames.ToArray());
                calNameCB.SelectedItem = controller.selectedCal;
            }
            catch (NullReferenceException)
            {
                // No calibrations were loaded: the VitalsBridge did not answer when it was created.
            }
            // Resets the name box and Remove directly, because the detached handler did not set
            // them during the refill.
            newCalNameTB.Enabled = false;
            newCalNameTB.Clear();
            removeCalBtn.Enabled = true;
            calNameCB.SelectedIndexChanged += calNameCB_SelectedIndexChanged;
        }

        private void calNameCB_SelectedIndexChanged(object sender, EventArgs e)
        {
            string name = (string)calNameCB.SelectedItem;
            newCalNameTB.Enabled = name == NewCalibration;
            // "(New Calibration)" stands for a name still to be typed: there is nothing to remove.
            removeCalBtn.Enabled = !newCalNameTB.Enabled;
            if (!newCalNameTB.Enabled)
            {
                controller.selectedCal = name;
            }
        }

        private void calibrateBtn_Click(object sender, EventArgs e)
        {
            // A new name comes from the text box, trimmed; otherwise the selected entry is used. A
            // name of only spaces becomes empty and is refused.
            string name = newCalNameTB.Enabled ? newCalNameTB.Text.Trim() : (string)calNameCB.SelectedItem;
            if (String.IsNullOrEmpty(name))
            {
                MessageBox.Show("Please type a name for the new calibration.");
                return;
            }
            if (controller.selectedCalType == SelectedCalType.SpO2)
            {
                calibrateSpO2(name);
            }
            else
            {
                // The temperature targets are the manikin's current T1 and T2 plus the offsets
                // shown, e.g. 37.0 with an offset of 0.5 gives a target of 37.5.
                VitalsSummary v = simMan3GController.getVitalsSummary();
                TemperatureCalForm form = new TemperatureCalForm(controller, name,
                    v.temp1 + (double)t1OffsetUD.Value, v.temp2 + (double)t2OffsetUD.Value);
                // A form that its constructor already disposed is skipped rather than shown.
                if (!form.IsDisposed)
                {
                    // The handler stores calData before closing the form, so the data is saved
                    // while ShowDialog is still running.
                    form.CalibrationCompletedEvent += (s, args) => { controller.setTemperatureCalData(form.calData); form.Close(); };
                    form.CalibrateTemperature();
                    form.ShowDialog(this);
                }
            }
            refreshCalList();
        }

        /// <summary>
        /// The pleth scale comes first; once it is accepted, each SpO2 point is calibrated.
        /// </summary>
        private void calibrateSpO2(string name)
        {
            // Only the pleth completion handler sets scaled, so closing the pleth form any other
            // way returns here without calibrating SpO2.
            bool scaled = false;
            PlethScaleForm pleth = new PlethScaleForm(controller, name);
            pleth.PlethScaleCompletedEvent += (s, args) => { scaled = true; pleth.Close(); };
            pleth.ShowDialog(this);
            if (!scaled)
            {
                return;
            }
            SpO2CalForm form = new SpO2CalForm(controller, name, pleth.originalScaleFactor, controller.spO2);
            if (!form.IsDisposed)
            {
                form.CalibrationCompletedEvent += (s, args) => { controller.setSpO2CalData(form.calData); form.Close(); };
                form.CalibrateSpO2();
                form.ShowDialog(this);
            }
        }

        private void removeCalBtn_Click(object sender, EventArgs e)
        {
            controller.removeCal((string)calNameCB.SelectedItem);
            refreshCalList();
        }

        ///////////////////////  Layout  /////////////////////

        private static Label label(string text, int x, int y)
        {
            return new Label { Text = text, Location = new Point(x, y), AutoSize = true };
        }

        private CheckBox waveCB(string text, int y, Action<bool> enable, bool enabled)
        {
            CheckBox box = new CheckBox { Text = text, Location = new Point(12, y), AutoSize = true, Checked = enabled };
            // The lambda reads box.Checked when the event fires, so each checkbox passes its own
            // new state to its setter.
            box.CheckedChanged += (s, e) => enable(box.Checked);
            return box;
        }

        private NumericUpDown offsetUD(string text, int y, Action<decimal> setOffset, int places = 0)
        {
            // Offsets range from -50 to 50. With decimal places the step is 0.1, otherwise 1, so a
            // T1 offset moves from 0.0 to 0.1 per click.
            NumericUpDown box = new NumericUpDown { Location = new Point(250, y), Width = 70, Minimum = -50, Maximum = 50,
                DecimalPlaces = places, Increment = places > 0 ? 0.1m : 1 };
            box.ValueChanged += (s, e) => setOffset(box.Value);
            // Adds the caption label to the form here, while the box itself is returned for the
            // caller to add.
            Controls.Add(label(text, 130, y + 2));
            return box;
        }

        /// <summary>
        /// Runs after both controllers exist, because the lambdas capture them. Checked is set
        /// before CheckedChanged is attached, so the initial wave states are not written to sm.
        /// Setting SelectedIndex 0 last raises calTypeCB_SelectedIndexChanged, which selects SpO2
        /// and fills the names.
        /// </summary>
        private void InitializeComponent()
        {
            SimMan3GController sm = simMan3GController;
            vitalsBridgeLbl = label("", 12, 10);
            manikinLbl = label("", 12, 85);
            vitalsLbl = label("", 12, 110);
            logTB = new TextBox { Location = new Point(12, 390), Size = new Size(620, 180), Multiline = true,
                ReadOnly = true, ScrollBars = ScrollBars.Vertical };

            Controls.AddRange(new Control[] {
                label("Waves:", 12, 170),
                waveCB("ECG", 190, on => sm.ecgWaveEnabled = on, true),
                waveCB("CO2", 215, on => sm.co2WaveEnabled = on, true),
                waveCB("PAP", 240, on => sm.papWaveEnabled = on, true),
                waveCB("PCWP", 265, on => sm.pcwpWaveEnabled = on, false),
                waveCB("CVP", 290, on => sm.cvpWaveEnabled = on, true),
                label("Offsets:", 130, 170),
                offsetUD("ABP mmHg", 190, v => sm.abpOffset = (int)v),
                offsetUD("CVP mmHg", 215, v => sm.cvpOffset = (int)v),
                offsetUD("PAP mmHg", 240, v => sm.papOffset = (int)v),
                offsetUD("PCWP mmHg", 265, v => sm.pcwpOffset = (int)v),
                t1OffsetUD = offsetUD("T1 deg. C", 290, v => sm.temp1Offset = (double)v, 1),
                t2OffsetUD = offsetUD("T2 deg. C", 315, v => sm.temp2Offset = (double)v, 1) });

            Button reconnectBtn = new Button { Text = "Reconnect manikin", Location = new Point(12, 350), Size = new Size(150, 28) };
            reconnectBtn.Click += reconnectBtn_Click;
            Button restartBtn = new Button { Text = "Restart VitalsBridge", Location = new Point(170, 350), Size = new Size(150, 28) };
            restartBtn.Click += restartBtn_Click;

            calTypeCB = new ComboBox { Location = new Point(360, 190), Width = 270, DropDownStyle = ComboBoxStyle.DropDownList };
            calTypeCB.Items.AddRange(new object[] { "SpO2", "CO2", "Temperature" });
            calNameCB = new ComboBox { Location = new Point(360, 225), Width = 270, DropDownStyle = ComboBoxStyle.DropDownList };
            newCalNameTB = new TextBox { Location = new Point(360, 260), Width = 270, Enabled = false };
            calibrateBtn = new Button { Text = "Calibrate", Location = new Point(360, 295), Size = new Size(130, 28) };
            removeCalBtn = new Button { Text = "Remove", Location = new Point(500, 295), Size = new Size(130, 28) };
            calTypeCB.SelectedIndexChanged += calTypeCB_SelectedIndexChanged;
            calibrateBtn.Click += calibrateBtn_Click;
            removeCalBtn.Click += removeCalBtn_Click;

            Controls.AddRange(new Control[] { vitalsBridgeLbl, manikinLbl, vitalsLbl, reconnectBtn, restartBtn,
                label("Calibration:", 360, 170), calTypeCB, calNameCB, newCalNameTB, calibrateBtn, removeCalBtn, logTB });
            calTypeCB.SelectedIndex = 0;

            uiTimer = new Timer { Interval = 500 };
            uiTimer.Tick += uiTimer_Tick;
            FormClosing += MainForm_FormClosing;
            ClientSize = new Size(644, 582);
            Text = "SimMan 3G VitalsBridge";
        }
    }
}
