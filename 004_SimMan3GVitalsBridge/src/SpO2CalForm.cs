/*
 * Runs an interactive SpO2 calibration. For each stored point the user moves a 0–100 track bar
 * that maps to a ratio from 1 to 250; that ratio is sent to the controller as the calibration
 * target, and Submit stores it in the point. The constructor turns on ratio override and
 * calibration state, and CalibrateSpO2 must then be called to load the points and start a
 * one-second timer. Closing the form turns both off and restores the original SpO2, plus the
 * original scale factor unless every point was submitted.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using SimMan3GVitalsBridge.Common;

namespace SimMan3GVitalsBridge
{
    public partial class SpO2CalForm : CalForm
    {
        private List<NumericPair<double>> spo2CalData;
        private const int MIN_RATIO = 250; 
        private const int MAX_RATIO = 1;
        private bool calTrackBarValChanged = false;
        private int origScaleFactor;
        private int origSpO2;

        public SpO2CalForm(VitalsBridgeController deviceController, String calName, int origScaleFactor, int origSpO2)
            : base(deviceController)
        {
            this.origScaleFactor = origScaleFactor;
            this.origSpO2 = origSpO2;
            // When the microcontroller is not started, the calibration flags are reset, the target
            // goes back to 98, and the form closes and disposes itself; the remaining setup is
            // skipped.
            if (!deviceController.getDeviceState(DeviceType.VitalsBridge).Equals(DeviceState.Started))
            {
                MessageBox.Show("Cannot calibrate SpO2: VitalsBridge microcontroller is not started.", "Calibration Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                deviceController.setSpO2CalibrationState(false);
                deviceController.spO2RatioOverride = false;
                deviceController.spo2CalTarget = 98;
                Close();
                Dispose();
                return;
            }

            this.Text = "SpO2 Calibration";
            unitsLbl.Text = "%";
            tgtDescLbl.Text = "Target SpO2:";


            this.calTrackBar.Maximum = 100;
            this.calTrackBar.Minimum = 0;
            this.calTrackBar.Value = calTrackBarValue = 97;
            this.calName = calName;
            calTimer.Interval = 1000;
            deviceController.spO2RatioOverride = true;
            deviceController.setSpO2CalibrationState(true);

        }

        private int trackBarValToRatio() 
        {
            // ratio range is from 1-250
            double maxRatio = Convert.ToDouble(MIN_RATIO), minRatio = Convert.ToDouble(MAX_RATIO);
            double trackBarVal = Convert.ToDouble(this.calTrackBarValue);
            // Linear map where 0 gives 250 and 100 gives 1. For the starting value 97, (25000 -
            // 249*97)/100 = 8.47, which rounds to 8.
            int ratio = Convert.ToInt32(((maxRatio * 100) - ((maxRatio - minRatio) * trackBarVal)) / 100);
            if(ratio < MAX_RATIO)
            {
                ratio = MAX_RATIO;
            }
            else if(ratio > MIN_RATIO)
            {
                ratio = MIN_RATIO;
            }
            return ratio;
        }

        private int ratioToTrackBarVal(double ratio)
        {
            double maxRatio = Convert.ToDouble(MIN_RATIO), minRatio = Convert.ToDouble(MAX_RATIO), trackBarVal;
            // Inverse of trackBarValToRatio: a ratio of 8 gives 100*242/249 = 97.2, which rounds
            // to 97, so the round trip keeps the slider where it was.
            trackBarVal = ((100 * (maxRatio - ratio)) / (maxRatio - minRatio));
            int value = Convert.ToInt32(trackBarVal);
            if (value < calTrackBar.Minimum)
            {
                value = calTrackBar.Minimum;
            }
            else if (value > calTrackBar.Maximum)
            {
                value = calTrackBar.Maximum;
            }
            return value;

        }

        public void CalibrateSpO2() 
        {
            // With an empty list, ElementAt in processSpO2Point throws before the timer is
            // started.
            spo2CalData = deviceController.getSpO2CalData().calData;
            totCalPtsLbl.Text = spo2CalData.Count.ToString();
            calPointIndex = 0;
            processSpO2Point();
            calTimer.Enabled = true;
            calTimer.Start();
        }

        private void processSpO2Point()
        {
            NumericPair<double> spo2Pair = spo2CalData.ElementAt(calPointIndex);
            tgtValLbl.Text = ((int)spo2Pair.item1).ToString();
            this.calPtNumLbl.Text = (calPointIndex + 1).ToString();
            // Only the first point moves the slider to its stored ratio; later points start
            // wherever the user left it.
            if (calPointIndex == 0)
            {
                this.calTrackBar.Value = calTrackBarValue = ratioToTrackBarVal(spo2Pair.item2);
            }

            // Sent right away, so the controller has a target for the new point without waiting
            // for a timer tick.
            deviceController.spo2CalTarget = trackBarValToRatio();
            this.submitBtn.Enabled = true;
        }

        protected override void submitBtn_Click(object sender, EventArgs e)
        {
            // Overwrites the current point's stored ratio, in the list taken from the controller,
            // with the slider's ratio.
            spo2CalData.ElementAt(calPointIndex).item2 = trackBarValToRatio();
            calPointIndex++;
            if (calPointIndex < spo2CalData.Count)
            {
                processSpO2Point();
            }
            else
            {
                calTimer.Stop();
                calTimer.Enabled = false;
                submitBtn.Enabled = false;
                successfulCalibration = true;
                OnCalibrationCompleted();
            }
        }

        protected override void CalForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (!successfulCalibration)
            {
                deviceController.spo2ScaleFactor = origScaleFactor;
            }
            deviceController.spO2RatioOverride = false;
            deviceController.setSpO2CalibrationState(false);
            deviceController.spO2 = origSpO2;
            deviceController.resendSpO2ScaleFactor();
            deviceController.resendNonwaveVitals();
        }

        protected override void timerElapsed(Object sender, EventArgs e)
        {
            // Slider moves only set a flag, so this tick sends at most one target per second,
            // using the latest position.
            if (calTrackBarValChanged)
            {
                int targetValue = trackBarValToRatio();
                deviceController.spo2CalTarget = targetValue;
                calTrackBarValChanged = false;
            }
        }

        protected override void calTrackBar_ValueChanged(object sender, EventArgs e)
        {
            base.calTrackBar_ValueChanged(sender, e);
            tbValLbl.Text = trackBarValToRatio().ToString();
            calTrackBarValChanged = true;
        }

        public CalData calData
        {
            get
            {
                // spo2CalData stays null until CalibrateSpO2 runs, so reading calData before then
                // throws CalException.
                if (spo2CalData != null)
                {
                    return new CalData(calName, spo2CalData);
                }
                else
                {
                    throw new CalException("Spo2 cal data is non-existant");
                }
            }
        }
    }
}
