/*
 * Builds the shared calibration dialog that subclasses drive. InitializeComponent creates the
 * labels, the slider, the timer and the disabled Submit button, and wires their events to virtual
 * handlers, so each subclass overrides only the steps it needs. The slider handler copies the
 * position into calTrackBarValue for the subclass to read. A subclass calls OnCalibrationCompleted
 * to raise CalibrationCompletedEvent to the owner.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace SimMan3GVitalsBridge
{
    /// <summary>
    /// Base of the calibration screens: a target to match, a slider the user moves until the
    /// monitor shows it, and a button that submits each point. Subclasses fill in the labels and
    /// handlers; CalibrationCompletedEvent tells the owner that every point was submitted.
    /// </summary>
    public partial class CalForm : Form
    {
        protected VitalsBridgeController deviceController;
        protected string calName;
        protected int calPointIndex;
        protected int calTrackBarValue;
        protected bool successfulCalibration = false;

        protected internal TrackBar calTrackBar;
        protected Timer calTimer;
        protected Label unitsLbl;
        protected Label units2Lbl;
        protected Label tgtDescLbl;
        protected internal Label tgtValLbl;
        protected Label totCalPtsLbl;
        protected Label calPtNumLbl;
        protected Label tbValLbl;
        protected internal Button submitBtn;

        public event EventHandler CalibrationCompletedEvent;

        public CalForm(VitalsBridgeController deviceController)
        {
            this.deviceController = deviceController;
            InitializeComponent();
        }

        protected void OnCalibrationCompleted()
        {
            // Skips raising when no owner subscribed; without the check, the call would throw
            // NullReferenceException.
            if (CalibrationCompletedEvent != null)
            {
                CalibrationCompletedEvent(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// The empty bodies let a subclass override only the handlers it needs, while the event
        /// wiring stays in this class.
        /// </summary>
        protected virtual void submitBtn_Click(object sender, EventArgs e) { }

        protected virtual void CalForm_FormClosing(object sender, FormClosingEventArgs e) { }

        protected virtual void timerElapsed(Object sender, EventArgs e) { }

        protected virtual void calTrackBar_ValueChanged(object sender, EventArgs e)
        {
            calTrackBarValue = calTrackBar.Value;
        }

        private static Label label(string text, int x, int y)
        {
            return new Label { Text = text, Location = new Point(x, y), AutoSize = true };
        }

        /// <summary>
        /// Submit starts disabled; because it is the AcceptButton, Enter clicks it once a subclass
        /// enables it.
        /// </summary>
        private void InitializeComponent()
        {
            this.calTimer = new Timer();
            this.calTrackBar = new TrackBar { Location = new Point(12, 80), Size = new Size(360, 45), TickStyle = TickStyle.None };
            this.tgtDescLbl = label("Target:", 12, 15);
            this.tgtValLbl = label("", 130, 15);
            this.unitsLbl = label("", 190, 15);
            this.units2Lbl = label("", 250, 15);
            this.tbValLbl = label("", 12, 130);
            this.calPtNumLbl = label("", 200, 45);
            this.totCalPtsLbl = label("", 260, 45);
            this.submitBtn = new Button { Text = "&Submit", Location = new Point(272, 125), Size = new Size(100, 30), Enabled = false };

            this.calTimer.Tick += new EventHandler(this.timerElapsed);
            this.calTrackBar.ValueChanged += new EventHandler(this.calTrackBar_ValueChanged);
            this.submitBtn.Click += new EventHandler(this.submitBtn_Click);
            this.FormClosing += new FormClosingEventHandler(this.CalForm_FormClosing);

            this.Controls.AddRange(new Control[] { tgtDescLbl, tgtValLbl, unitsLbl, units2Lbl,
                label("Calibration point", 12, 45), calPtNumLbl, label("of", 230, 45), totCalPtsLbl,
                calTrackBar, tbValLbl, submitBtn });
            this.AcceptButton = this.submitBtn;
            this.ClientSize = new Size(384, 170);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Text = "Calibration";
        }
    }
}
