/*
 * Runs an interactive temperature calibration. Each stored point's target temperature is shown in
 * Celsius and Fahrenheit, and the user moves a 0–250 track bar that maps linearly to 16–55 °C.
 * That temperature is sent to the controller as the calibration target, and Submit stores it in
 * the point. The constructor enables the calibration state, and CalibrateTemperature loads the
 * points and starts a one-second timer that forwards slider changes. Closing the form always
 * disables calibration and restores both original temperatures, whether or not every point was
 * submitted.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using SimMan3GVitalsBridge.Common;

namespace SimMan3GVitalsBridge
{
    public partial class TemperatureCalForm : CalForm
    {
        private List<NumericPair<double>> temperatureCalData;
        private const double MIN_TEMP = 16.0;
        private const double MAX_TEMP = 55.0;
        private bool calTrackBarValChanged = false;
        private double origTemperature1;
        private double origTemperature2;

        public TemperatureCalForm(VitalsBridgeController deviceController, string calName, double origTemperature1, double origTemperature2)
            : base(deviceController)
        {
            this.origTemperature1 = origTemperature1;
            this.origTemperature2 = origTemperature2;
            // When the microcontroller is not started, only the calibration state is cleared
            // before the form closes and disposes itself; the remaining setup is skipped.
            if (!deviceController.getDeviceState(DeviceType.VitalsBridge).Equals(DeviceState.Started))
            {
                MessageBox.Show("Cannot calibrate Temperature: VitalsBridge microcontroller is not started.", "Calibration Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                deviceController.setTemperatureCalibrationState(false);
                Close();
                Dispose();
                return;
            }

            this.Text = "Temperature Calibration";
            unitsLbl.Text = " deg. C";
            units2Lbl.Text = "";
            units2Lbl.Visible = true;
            tgtDescLbl.Text = "Target Temp.:";

            calTrackBar.Maximum = 250;
            calTrackBar.Minimum = 0;
            // A starting value of 150 maps to 150*39/250 + 16 = 39.4 °C.
            calTrackBar.Value = calTrackBarValue = 150;
            this.calName = calName;
            calTimer.Interval = 1000;
            deviceController.setTemperatureCalibrationState(true);
        }

        /// <summary>
        /// Each tick is worth 39/250 = 0.156 °C, so 0 gives 16.0 and 250 gives 55.0, and the result
        /// is clamped to that range.
        /// </summary>
        private double trackBarValToTemperature()
        {
            // temp range is from 16 to 55 deg. C
            double temperature = ((calTrackBarValue) * (MAX_TEMP - MIN_TEMP) /
                Convert.ToDouble(calTrackBar.Maximum - calTrackBar.Minimum)) + MIN_TEMP;
            Console.WriteLine("trackBar to Temp: " + temperature.ToString("0.0"));
            if (temperature > MAX_TEMP)
            {
                temperature = MAX_TEMP;
            }
            else if (temperature < MIN_TEMP)
            {
                temperature = MIN_TEMP;
            }
            return temperature;
        }

        private int temperatureToTrackBarVal(double temperature)
        {
            // Inverse of trackBarValToTemperature with rounding: 39.4 °C gives 250*23.4/39 = 150,
            // and 37.0 °C gives 134.6, which rounds to 135 and maps back to 37.06 °C.
            int trackBarValue = Convert.ToInt32(Convert.ToDouble(calTrackBar.Maximum - calTrackBar.Minimum) * (temperature - MIN_TEMP) / (MAX_TEMP - MIN_TEMP));
            Console.WriteLine("temp to trackbar: " + trackBarValue);
            if (trackBarValue > calTrackBar.Maximum)
            {
                trackBarValue = calTrackBar.Maximum;
            }
            else if (trackBarValue < calTrackBar.Minimum)
            {
                trackBarValue = calTrackBar.Minimum;
            }
            return trackBarValue;
        }

        public void CalibrateTemperature()
        {
            // With an empty list, ElementAt in processTemperaturePoint throws before the timer is
            // started.
            temperatureCalData = deviceController.getTemperatureCalData().calData;
            totCalPtsLbl.Text = temperatureCalData.Count.ToString();
            calPointIndex = 0;
            processTemperaturePoint();
            calTimer.Enabled = true;
            calTimer.Start();
        }

        private void processTemperaturePoint()
        {
            NumericPair<double> temperaturePair = temperatureCalData.ElementAt(calPointIndex);
            tgtValLbl.Text = temperaturePair.item1.ToString("0.0");
            unitsLbl.Text = " deg. C";
            // Used for display only; a target of 37.0 °C shows as 98.6 deg. F.
            units2Lbl.Text = "(" + (1.8 * temperaturePair.item1 + 32).ToString("0.0") + " deg. F)";
            this.calPtNumLbl.Text = (calPointIndex + 1).ToString();
            // Only the first point moves the slider to its stored temperature; later points keep
            // the user's last position.
            if (calPointIndex == 0)
            {
                this.calTrackBar.Value = calTrackBarValue = (temperatureToTrackBarVal(temperaturePair.item2));
            }

            deviceController.temperatureCalTarget = trackBarValToTemperature();
            this.submitBtn.Enabled = true;
        }

        protected override void submitBtn_Click(object sender, EventArgs e)
        {
            // Stores the slider's temperature as the point's second value, overwriting what the
            // controller's list held.
            temperatureCalData.ElementAt(calPointIndex).item2 = trackBarValToTemperature();
            calPointIndex++;
            if (calPointIndex < temperatureCalData.Count)
            {
                processTemperaturePoint();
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
            // Runs even after a successful calibration, so both temperatures always go back to the
            // values passed to the constructor. The timer is stopped here because the form may
            // close partway through.
            deviceController.setTemperatureCalibrationState(false);
            deviceController.updateTemp1(origTemperature1);
            deviceController.updateTemp2(origTemperature2);
            deviceController.resendNonwaveVitals();
            calTimer.Stop();
            calTimer.Enabled = false;
        }

        protected override void timerElapsed(Object sender, EventArgs e)
        {
            // Slider moves only set a flag, so at most one target per second is sent, using the
            // latest position.
            if (calTrackBarValChanged)
            {
                double targetValue = trackBarValToTemperature();
                deviceController.temperatureCalTarget = targetValue;
                calTrackBarValChanged = false;
            }
        }

        protected override void calTrackBar_ValueChanged(object sender, EventArgs e)
        {
            base.calTrackBar_ValueChanged(sender, e);
            tbValLbl.Text = trackBarValToTemperature().ToString("0.0");
            calTrackBarValChanged = true;
        }

        public CalData calData
        {
            get
            {
                // temperatureCalData stays null until CalibrateTemperature runs, so reading
                // calData before then throws CalException.
                if (temperatureCalData != null)
                {
                    return new CalData(calName, temperatureCalData);
                }
                else
                {
                    throw new CalException("Temperature cal data is non-existant");
                }
            }
        }
    }
}
