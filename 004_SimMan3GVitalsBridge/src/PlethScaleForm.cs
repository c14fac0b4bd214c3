/*
 * Lets the user pick an SpO2 pleth waveform scale factor from 1 to 10 and sends each change to the
 * VitalsBridgeController at once, so its effect can be seen live. The controller's factor is saved
 * before the first change is sent. Clicking Continue marks the change as accepted and raises
 * PlethScaleCompletedEvent. Closing the form without that restores and resends the saved factor.
 */
using System;
using System.Windows.Forms;

namespace SimMan3GVitalsBridge
{
    public partial class PlethScaleForm : Form
    {
        private VitalsBridgeController vbController;
        private int oldScaleFactor;
        public int originalScaleFactor { get { return oldScaleFactor; } }
        private bool plethScaleChangeSuccessful = false;
        private string calName;
        public string calibrationName { get { return calName; } }
        public delegate void PlethScaleCompletedHandler(object sender, EventArgs e);
        public event EventHandler PlethScaleCompletedEvent;

        public PlethScaleForm(VitalsBridgeController deviceController, string calName)
        {
            InitializeComponent();
            vbController = deviceController;
            // Captured before changeScaleFactor runs, so a cancel restores the controller's own
            // factor rather than the up-down's starting value of 4.
            oldScaleFactor = vbController.spo2ScaleFactor;
            changeScaleFactor();
            this.calName = calName;
            this.Text = calName + " Cal. Scale Factor";
        }

        private void changeScaleFactor()
        {
            // The up-down keeps the NumericUpDown default minimum of 0, so a 0 is raised to 1
            // here. Setting Value fires ValueChanged, which runs this method again with the
            // clamped value before it is sent.
            if (scaleUD.Value > 10)
            {
                scaleUD.Value = 10;
            }
            else if (scaleUD.Value < 1)
            {
                scaleUD.Value = 1;
            }
            vbController.spo2ScaleFactor = Convert.ToInt32(scaleUD.Value);
            vbController.resendSpO2ScaleFactor();
        }

        private void scaleUD_ValueChanged(object sender, EventArgs e)
        {
            changeScaleFactor();
        }

        private void continueBtn_Click(object sender, EventArgs e)
        {
            OnPlethScaleCompleted();
        }

        public void OnPlethScaleCompleted() 
        {
            plethScaleChangeSuccessful = true;
            if (PlethScaleCompletedEvent != null)
            {
                PlethScaleCompletedEvent(this, EventArgs.Empty);
            }
        }

        private void PlethScaleForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (!plethScaleChangeSuccessful)
            {
                vbController.spo2ScaleFactor = originalScaleFactor;
                vbController.resendSpO2ScaleFactor();
            }
        }
    }
}
